// SQL Server stand-in (SQL Server can't be had here). It speaks TDS on 127.0.0.1 to the
// project's unchanged SqlClient code and hands the work to PostgreSQL through Npgsql,
// translating the T-SQL that the project sends (see TSql.cs).
//
//   SqlServerStandIn --port 14330 --pg "Host=127.0.0.1;Username=..;Password=..;Database=.."
//   SqlServerStandIn --pg "..." --run schema.sql [data.sql ...]   runs T-SQL files (batches split on GO lines)
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using Npgsql;

namespace SqlServerStandIn
{
    public static class Program
    {
        // Helpers that give PostgreSQL the T-SQL functions and the string '+' that the project uses.
        const string Preparacion = @"
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT statement_timestamp()::timestamp';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION len(numeric) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length($1::text)';
CREATE OR REPLACE FUNCTION rtrim(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION ltrim(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $2 < 0 THEN NULL ELSE repeat($1, $2) END';
DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); EXCEPTION WHEN duplicate_function THEN NULL; END $$;";

        public static string CadenaPg;

        public static NpgsqlConnection AbrirPg()
        {
            var pg = new NpgsqlConnection(CadenaPg);
            pg.Open();
            using (var cmd = new NpgsqlCommand("SET DateStyle = 'ISO, DMY'", pg))
                cmd.ExecuteNonQuery();
            return pg;
        }

        public static int Main(string[] args)
        {
            int puerto = 14330;
            var archivos = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--port") puerto = int.Parse(args[++i]);
                else if (args[i] == "--pg") CadenaPg = args[++i];
                else if (args[i] == "--run") while (i + 1 < args.Length) archivos.Add(args[++i]);
            }
            using (var pg = AbrirPg())
            using (var cmd = new NpgsqlCommand(Preparacion, pg))
                cmd.ExecuteNonQuery();

            if (archivos.Count > 0)
            {
                using (var pg = AbrirPg())
                {
                    var sesion = new TSql(pg);
                    // Each file is split into batches at lines holding only GO, unlike sqlcmd,
                    // which also takes a repeat count such as GO 5.
                    foreach (var archivo in archivos)
                        foreach (var lote in Regex.Split(File.ReadAllText(archivo), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                        {
                            if (lote.Trim() == "") continue;
                            var salida = new Resultados();
                            sesion.Ejecutar(lote, new Dictionary<string, object>(), salida);
                            if (salida.Error != null)
                            {
                                Console.Error.WriteLine(archivo + ": " + salida.Error + Environment.NewLine + lote);
                                // The run stops at the first failing batch and returns 1, unlike
                                // sqlcmd, which by default goes on to the next batch.
                                return 1;
                            }
                        }
                }
                return 0;
            }

            var escucha = new TcpListener(IPAddress.Loopback, puerto);
            escucha.Start();
            Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + puerto);
            while (true)
            {
                var cliente = escucha.AcceptTcpClient();
                new Thread(() => new Tds(cliente).Atender()) { IsBackground = true }.Start();
            }
        }
    }
}
