// Part of the SQL Server stand-in: the TDS side. One client connection, one PostgreSQL session.
// Pre-login (no encryption), login, SQL batches, RPC sp_executesql, transaction-manager requests
// and attention; results go back as NVARCHAR(MAX), DECIMAL, INT, BIT, FLOAT and DATETIME columns.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using Npgsql;

namespace SqlServerStandIn
{
    public class Tds
    {
        static readonly byte[] Intercalacion = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        readonly TcpClient cliente;
        readonly NetworkStream red;
        int tamano = 4096;
        NpgsqlConnection pg;
        TSql sesion;
        long transaccion;

        public Tds(TcpClient cliente) { this.cliente = cliente; red = cliente.GetStream(); }

        public void Atender()
        {
            try
            {
                while (true)
                {
                    var (tipo, datos) = LeerMensaje();
                    if (datos == null) break;
                    switch (tipo)
                    {
                        // The client's pre-login payload is ignored and the reply always declares
                        // encryption not supported, unlike SQL Server, which reads the client's
                        // options and can negotiate TLS.
                        case 0x12: Prelogin(); break;
                        case 0x10: Login(datos); break;
                        case 0x01: Lote(Encoding.Unicode.GetString(datos, SaltarCabeceras(datos), datos.Length - SaltarCabeceras(datos)), new Dictionary<string, object>(), false); break;
                        case 0x03: Rpc(datos); break;
                        case 0x0E: Transaccion(datos); break;
                        // An attention gets a DONE carrying the attention flag, but nothing is
                        // cancelled, because each request has already been fully answered before
                        // the next packet is read; SQL Server stops the running request.
                        case 0x06: Enviar(w => Done(w, 0xFD, 0x20, 0)); break;
                    }
                }
            }
            catch (IOException) { }
            catch (Exception ex) { Console.Error.WriteLine(ex); }
            finally { pg?.Dispose(); cliente.Close(); }
        }

        (byte, byte[]) LeerMensaje()
        {
            var todo = new MemoryStream();
            byte tipo = 0;
            var cab = new byte[8];
            while (true)
            {
                if (!LeerExacto(cab, 8)) return (0, null);
                tipo = cab[0];
                int largo = (cab[2] << 8) | cab[3];
                var cuerpo = new byte[largo - 8];
                if (!LeerExacto(cuerpo, cuerpo.Length)) return (0, null);
                todo.Write(cuerpo, 0, cuerpo.Length);
                if ((cab[1] & 1) != 0) return (tipo, todo.ToArray());
            }
        }

        bool LeerExacto(byte[] b, int n)
        {
            int leido = 0;
            while (leido < n)
            {
                int r = red.Read(b, leido, n - leido);
                if (r <= 0) return false;
                leido += r;
            }
            return true;
        }

        void Enviar(Action<BinaryWriter> escribir)
        {
            var ms = new MemoryStream();
            using (var w = new BinaryWriter(ms, Encoding.Unicode, true)) escribir(w);
            var datos = ms.ToArray();
            int max = tamano - 8, paquete = 1;
            for (int pos = 0; pos < datos.Length || pos == 0; pos += max)
            {
                int n = Math.Min(max, datos.Length - pos);
                bool ultimo = pos + n >= datos.Length;
                var p = new byte[n + 8];
                p[0] = 0x04; p[1] = (byte)(ultimo ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = (byte)paquete++;
                Array.Copy(datos, pos, p, 8, n);
                red.Write(p, 0, p.Length);
                if (ultimo) break;
            }
        }

        static int SaltarCabeceras(byte[] d) => BitConverter.ToInt32(d, 0);

        // ---------------------------------------------------------------- login
        void Prelogin()
        {
            // VERSION, ENCRYPTION = NOT_SUP, INSTOPT, THREADID, MARS; the data follows the option table.
            byte[][] valores = { new byte[] { 16, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
            Enviar(w =>
            {
                int pos = valores.Length * 5 + 1;
                for (int i = 0; i < valores.Length; i++)
                {
                    w.Write((byte)i); w.Write((byte)(pos >> 8)); w.Write((byte)pos); w.Write((byte)0); w.Write((byte)valores[i].Length);
                    pos += valores[i].Length;
                }
                w.Write((byte)0xFF);
                foreach (var v in valores) w.Write(v);
            });
        }

        void Login(byte[] d)
        {
            // Only the packet size is taken from the login record, and user name, password and
            // database are never checked, so every login succeeds, unlike SQL Server, which
            // rejects bad credentials.
            tamano = BitConverter.ToInt32(d, 8);
            pg = Program.AbrirPg();
            sesion = new TSql(pg);
            Enviar(w =>
            {
                EnvChange(w, 1, BVarchar(pg.Database), BVarchar("master"));
                EnvChange(w, 7, new byte[] { 5 }.Concat(Intercalacion).ToArray(), new byte[] { 0 });
                EnvChange(w, 4, BVarchar(tamano.ToString()), BVarchar(tamano.ToString()));
                var prog = BVarchar("Microsoft SQL Server");
                w.Write((byte)0xAD); w.Write((ushort)(1 + 4 + prog.Length + 4));
                w.Write((byte)1); w.Write(new byte[] { 0x74, 0, 0, 4 }); w.Write(prog); w.Write(new byte[] { 16, 0, 0, 0 });
                Done(w, 0xFD, 0, 0);
            });
        }

        static byte[] BVarchar(string s) => new[] { (byte)s.Length }.Concat(Encoding.Unicode.GetBytes(s)).ToArray();

        static void EnvChange(BinaryWriter w, byte tipo, byte[] nuevo, byte[] viejo)
        {
            w.Write((byte)0xE3); w.Write((ushort)(1 + nuevo.Length + viejo.Length)); w.Write(tipo); w.Write(nuevo); w.Write(viejo);
        }

        static void Done(BinaryWriter w, byte token, ushort estado, long filas, ushort orden = 0xC5)
        {
            // orden 0xC1 (SELECT) keeps a result set's count out of the rows affected.
            w.Write(token); w.Write(estado); w.Write(orden); w.Write(filas);
        }

        // ---------------------------------------------------------------- requests
        void Transaccion(byte[] d)
        {
            int pos = SaltarCabeceras(d);
            int pedido = BitConverter.ToUInt16(d, pos);
            byte[] descriptor = new byte[] { 8 }.Concat(BitConverter.GetBytes(transaccion)).ToArray();
            // Only begin, commit and rollback requests reach PostgreSQL. Any other
            // transaction-manager request, such as a savepoint, gets a bare DONE and does nothing,
            // unlike SQL Server, which carries them out.
            string sql = pedido == 5 ? "BEGIN" : pedido == 7 ? "COMMIT" : pedido == 8 ? "ROLLBACK" : null;
            if (sql != null) using (var cmd = new NpgsqlCommand(sql, pg)) cmd.ExecuteNonQuery();
            Enviar(w =>
            {
                if (pedido == 5)
                {
                    transaccion++;
                    EnvChange(w, 8, new byte[] { 8 }.Concat(BitConverter.GetBytes(transaccion)).ToArray(), new byte[] { 0 });
                }
                else if (pedido == 7 || pedido == 8) EnvChange(w, (byte)(pedido == 7 ? 9 : 10), new byte[] { 0 }, descriptor);
                Done(w, 0xFD, 0, 0);
            });
        }

        void Rpc(byte[] d)
        {
            int pos = SaltarCabeceras(d);
            int largo = BitConverter.ToUInt16(d, pos); pos += 2;
            if (largo == 0xFFFF) pos += 2; else pos += largo * 2;
            pos += 2; // option flags
            var valores = new List<(string Nombre, object Valor)>();
            while (pos < d.Length)
            {
                int n = d[pos++];
                string nombre = Encoding.Unicode.GetString(d, pos, n * 2); pos += n * 2;
                pos++; // status flags
                valores.Add((nombre, LeerValor(d, ref pos)));
            }
            var parametros = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // The procedure name or id is skipped, the first parameter is always run as the SQL
            // text and the second is dropped, so every RPC acts as sp_executesql. SQL Server runs
            // whichever procedure is named.
            for (int i = 2; i < valores.Count; i++) parametros[valores[i].Nombre] = valores[i].Valor;
            Lote((string)valores[0].Valor, parametros, true);
        }

        static object LeerValor(byte[] d, ref int pos)
        {
            byte tipo = d[pos++];
            switch (tipo)
            {
                case 0xE7: case 0xA7: case 0xEF: case 0xAF:
                    {
                        int max = BitConverter.ToUInt16(d, pos); pos += 2 + 5;
                        var enc = tipo == 0xE7 || tipo == 0xEF ? Encoding.Unicode : Encoding.Latin1;
                        if (max != 0xFFFF)
                        {
                            int n = BitConverter.ToUInt16(d, pos); pos += 2;
                            if (n == 0xFFFF) return null;
                            pos += n; return enc.GetString(d, pos - n, n);
                        }
                        ulong total = BitConverter.ToUInt64(d, pos); pos += 8;
                        if (total == ulong.MaxValue) return null;
                        var ms = new MemoryStream();
                        while (true)
                        {
                            int n = BitConverter.ToInt32(d, pos); pos += 4;
                            if (n == 0) break;
                            ms.Write(d, pos, n); pos += n;
                        }
                        return enc.GetString(ms.ToArray());
                    }
                case 0x63: case 0x23:
                    {
                        pos += 4 + 5;
                        int n = BitConverter.ToInt32(d, pos); pos += 4;
                        if (n < 0) return null;
                        pos += n; return (tipo == 0x63 ? Encoding.Unicode : Encoding.Latin1).GetString(d, pos - n, n);
                    }
                case 0x6A: case 0x6C:
                    {
                        pos += 2; byte escala = d[pos++];
                        int n = d[pos++];
                        if (n == 0) return null;
                        var entero = new BigInteger(d.Skip(pos + 1).Take(n - 1).Concat(new byte[] { 0 }).ToArray());
                        decimal v = (decimal)entero / (decimal)Math.Pow(10, escala);
                        v = d[pos] == 1 ? v : -v; pos += n;
                        return v;
                    }
                default:
                    {
                        pos++; // max length
                        int n = d[pos++];
                        if (n == 0) return null;
                        pos += n;
                        switch (tipo)
                        {
                            case 0x26: return n == 1 ? d[pos - 1] : n == 2 ? BitConverter.ToInt16(d, pos - n) : n == 4 ? BitConverter.ToInt32(d, pos - n) : (object)BitConverter.ToInt64(d, pos - n);
                            case 0x68: return d[pos - 1] != 0;
                            case 0x6D: return n == 4 ? BitConverter.ToSingle(d, pos - n) : (object)BitConverter.ToDouble(d, pos - n);
                            case 0x6F: return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, pos - n)).AddMilliseconds(BitConverter.ToUInt32(d, pos - 4) / 0.3);
                            // Parameter types not handled above, such as uniqueidentifier or
                            // varbinary, throw here, while SQL Server accepts them.
                            default: throw new NotSupportedException("Tipo de parámetro TDS 0x" + tipo.ToString("X2"));
                        }
                    }
            }
        }

        void Lote(string sql, Dictionary<string, object> parametros, bool rpc)
        {
            var salida = new Resultados();
            sesion.Ejecutar(sql, parametros, salida);
            Enviar(w =>
            {
                byte done = rpc ? (byte)0xFF : (byte)0xFD;
                foreach (var item in salida.Items)
                {
                    if (item is Conjunto c) { EscribirConjunto(w, c); Done(w, done, 0x11, c.Filas.Count, 0xC1); }
                    else Done(w, done, 0x11, (long)item);
                }
                if (salida.Error != null)
                {
                    var msg = Encoding.Unicode.GetBytes(salida.Error);
                    var srv = BVarchar("standin");
                    w.Write((byte)0xAA); w.Write((ushort)(4 + 1 + 1 + 2 + msg.Length + srv.Length + 1 + 4));
                    // Every error goes out with the fixed number 50000, state 1 and severity 16,
                    // whatever failed, while SQL Server reports the real error number.
                    w.Write(50000); w.Write((byte)1); w.Write((byte)16);
                    w.Write((ushort)(msg.Length / 2)); w.Write(msg); w.Write(srv); w.Write((byte)0); w.Write(1);
                }
                if (rpc) { w.Write((byte)0x79); w.Write(0); Done(w, 0xFE, (ushort)(salida.Error != null ? 2 : 0), 0); }
                else Done(w, 0xFD, (ushort)(salida.Error != null ? 2 : 0), 0);
            });
        }

        // ---------------------------------------------------------------- results
        static void EscribirConjunto(BinaryWriter w, Conjunto c)
        {
            // Numbers keep their declared scale; computed ones take the largest scale in the column.
            foreach (var (col, i) in c.Columnas.Select((col, i) => (col, i)))
                if (col.Tipo == typeof(decimal) && col.Escala < 0)
                    col.Escala = c.Filas.Select(f => f[i] is decimal m ? (decimal.GetBits(m)[3] >> 16) & 0xFF : 0).DefaultIfEmpty(0).Max();
            w.Write((byte)0x81); w.Write((ushort)c.Columnas.Count);
            foreach (var col in c.Columnas)
            {
                w.Write(0); w.Write((ushort)1);
                var t = col.Tipo;
                if (t == typeof(decimal)) { w.Write((byte)0x6A); w.Write((byte)17); w.Write((byte)38); w.Write((byte)col.Escala); }
                else if (t == typeof(int) || t == typeof(short) || t == typeof(byte)) { w.Write((byte)0x26); w.Write((byte)4); }
                else if (t == typeof(long)) { w.Write((byte)0x26); w.Write((byte)8); }
                else if (t == typeof(bool)) { w.Write((byte)0x68); w.Write((byte)1); }
                else if (t == typeof(double) || t == typeof(float)) { w.Write((byte)0x6D); w.Write((byte)8); }
                else if (t == typeof(DateTime)) { w.Write((byte)0x6F); w.Write((byte)8); }
                else { w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Intercalacion); }
                w.Write(BVarchar(col.Nombre));
            }
            foreach (var fila in c.Filas)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < fila.Length; i++) Valor(w, c.Columnas[i], fila[i]);
            }
        }

        static void Valor(BinaryWriter w, Columna col, object v)
        {
            var t = col.Tipo;
            if (t == typeof(decimal))
            {
                if (v == null) { w.Write((byte)0); return; }
                var m = (decimal)v;
                int[] bits = decimal.GetBits(m);
                int escala = (bits[3] >> 16) & 0xFF;
                var entero = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
                if (col.Escala >= escala) entero *= BigInteger.Pow(10, col.Escala - escala);
                else entero = BigInteger.Divide(entero + BigInteger.Pow(10, escala - col.Escala) / 2, BigInteger.Pow(10, escala - col.Escala));
                var b = entero.ToByteArray();
                w.Write((byte)17); w.Write((byte)(m < 0 ? 0 : 1));
                w.Write(b.Concat(new byte[16]).Take(16).ToArray());
            }
            else if (t == typeof(int) || t == typeof(short) || t == typeof(byte))
            {
                if (v == null) w.Write((byte)0); else { w.Write((byte)4); w.Write(Convert.ToInt32(v)); }
            }
            else if (t == typeof(long)) { if (v == null) w.Write((byte)0); else { w.Write((byte)8); w.Write((long)v); } }
            else if (t == typeof(bool)) { if (v == null) w.Write((byte)0); else { w.Write((byte)1); w.Write((bool)v ? (byte)1 : (byte)0); } }
            else if (t == typeof(double) || t == typeof(float)) { if (v == null) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToDouble(v)); } }
            else if (t == typeof(DateTime))
            {
                if (v == null) { w.Write((byte)0); return; }
                var d = (DateTime)v;
                w.Write((byte)8); w.Write((d.Date - new DateTime(1900, 1, 1)).Days); w.Write((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3));
            }
            else
            {
                if (v == null) { w.Write(ulong.MaxValue); return; }
                var b = Encoding.Unicode.GetBytes(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                w.Write((ulong)b.Length);
                if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                w.Write(0);
            }
        }
    }
}
