// Part of the SQL Server stand-in: runs a T-SQL batch on a PostgreSQL session. The control flow
// (DECLARE, SET, SELECT @v =, IF, WHILE, BEGIN/END, the cursor statements) runs here; every other
// statement is translated token by token and sent to PostgreSQL, with the variables written in as
// literals.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn
{
    public class Columna { public string Nombre; public Type Tipo; public int Escala; }
    public class Conjunto { public List<Columna> Columnas = new List<Columna>(); public List<object[]> Filas = new List<object[]>(); }

    /// <summary>What a batch gives back, in order: Conjunto (a result set) or long (rows affected).</summary>
    public class Resultados
    {
        public List<object> Items = new List<object>();
        public string Error;
    }

    enum Clase { Palabra, Citada, Variable, Texto, Numero, Simbolo, Crudo }

    class Token
    {
        public Clase Clase; public string Texto;
        public string Mayus => Clase == Clase.Palabra ? Texto.ToUpperInvariant() : null;
        public override string ToString() => Texto;
    }

    abstract class Sentencia { }
    class Simple : Sentencia { public List<Token> Tokens; }
    class Declarar : Sentencia { public List<(string Nombre, string Tipo)> Variables = new List<(string, string)>(); }
    class Cursor : Sentencia { public string Nombre; public List<Token> Consulta; }
    class Asignar : Sentencia { public string Variable; public List<Token> Expresion; }
    class Si : Sentencia { public List<Token> Condicion; public Sentencia Entonces, Sino; }
    class Mientras : Sentencia { public List<Token> Condicion; public Sentencia Cuerpo; }
    class Bloque : Sentencia { public List<Sentencia> Sentencias = new List<Sentencia>(); }
    class OperarCursor : Sentencia { public string Accion, Nombre; public List<string> Destinos = new List<string>(); }

    public class TSql
    {
        static readonly HashSet<string> Inicios = new HashSet<string> {
            "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END",
            "OPEN", "FETCH", "CLOSE", "DEALLOCATE", "CREATE", "DROP", "ALTER" };

        readonly NpgsqlConnection pg;
        Dictionary<string, object> vars;
        Dictionary<string, string> tipos;
        Dictionary<string, List<Token>> cursores;
        Dictionary<string, Queue<object[]>> abiertos;
        Resultados salida;

        public TSql(NpgsqlConnection pg) { this.pg = pg; }

        public void Ejecutar(string lote, Dictionary<string, object> parametros, Resultados salida)
        {
            this.salida = salida;
            vars = new Dictionary<string, object>(parametros, StringComparer.OrdinalIgnoreCase);
            tipos = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            cursores = new Dictionary<string, List<Token>>(StringComparer.OrdinalIgnoreCase);
            abiertos = new Dictionary<string, Queue<object[]>>(StringComparer.OrdinalIgnoreCase);
            try
            {
                var tokens = Tokenizar(lote);
                int pos = 0;
                while (pos < tokens.Count)
                {
                    var s = Leer(tokens, ref pos);
                    if (s != null) Correr(s);
                }
            }
            catch (PostgresException ex) { salida.Error = ex.MessageText; }
            catch (Exception ex) { salida.Error = ex.Message; }
            if (salida.Error != null) Console.Error.WriteLine(salida.Error + Environment.NewLine + "    " + lote.Trim());
        }

        // ---------------------------------------------------------------- lexer
        static List<Token> Tokenizar(string sql)
        {
            var t = new List<Token>();
            int i = 0, n = sql.Length;
            while (i < n)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && sql[i + 1] == '*') { int f = sql.IndexOf("*/", i + 2); i = f < 0 ? n : f + 2; continue; }
                int ini = i;
                if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\''))
                {
                    if (c != '\'') i++;
                    var sb = new StringBuilder();
                    i++;
                    while (i < n)
                    {
                        // An unclosed quote takes the rest of the batch as text here, unlike SQL
                        // Server, which reports an unclosed quotation mark.
                        if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                        sb.Append(sql[i++]);
                    }
                    t.Add(new Token { Clase = Clase.Texto, Texto = sb.ToString() });
                }
                else if (c == '[')
                {
                    // The name ends at the first ], so ]] is not read as an escaped ], unlike SQL
                    // Server.
                    int f = sql.IndexOf(']', i);
                    t.Add(new Token { Clase = Clase.Citada, Texto = sql.Substring(i + 1, f - i - 1) });
                    i = f + 1;
                }
                else if (c == '@')
                {
                    i++;
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@')) i++;
                    t.Add(new Token { Clase = Clase.Variable, Texto = sql.Substring(ini, i - ini) });
                }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
                {
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    t.Add(new Token { Clase = Clase.Numero, Texto = sql.Substring(ini, i - ini) });
                }
                else if (char.IsLetter(c) || c == '_' || c == '#')
                {
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '#' || sql[i] == '$')) i++;
                    t.Add(new Token { Clase = Clase.Palabra, Texto = sql.Substring(ini, i - ini) });
                }
                else
                {
                    string dos = i + 1 < n ? sql.Substring(i, 2) : "";
                    if (dos == "<=" || dos == ">=" || dos == "<>" || dos == "!=" || dos == "!<" || dos == "!>") i += 2; else i++;
                    t.Add(new Token { Clase = Clase.Simbolo, Texto = sql.Substring(ini, i - ini) });
                }
            }
            return t;
        }

        // ---------------------------------------------------------------- parser
        static bool Es(List<Token> t, int pos, string palabra) => pos < t.Count && t[pos].Mayus == palabra;

        Sentencia Leer(List<Token> t, ref int pos)
        {
            while (pos < t.Count && t[pos].Texto == ";") pos++;
            if (pos >= t.Count) return null;
            string w = t[pos].Mayus;
            switch (w)
            {
                case "DECLARE":
                    {
                        pos++;
                        if (pos + 1 < t.Count && t[pos].Clase != Clase.Variable && Es(t, pos + 1, "CURSOR"))
                        {
                            var cur = new Cursor { Nombre = t[pos].Texto };
                            while (!Es(t, pos, "FOR")) pos++;
                            pos++;
                            cur.Consulta = Juntar(t, ref pos);
                            return cur;
                        }
                        var d = new Declarar();
                        while (true)
                        {
                            // Only the name, an optional AS and the type are read, so in DECLARE
                            // @n int = 0, which SQL Server accepts, the "= 0" is left to be read
                            // as the next statement.
                            string nombre = t[pos++].Texto;
                            if (Es(t, pos, "AS")) pos++;
                            string tipo = t[pos++].Texto;
                            if (pos < t.Count && t[pos].Texto == "(")
                                while (true) { tipo += t[pos].Texto; if (t[pos++].Texto == ")") break; }
                            d.Variables.Add((nombre, tipo));
                            if (pos < t.Count && t[pos].Texto == ",") pos++; else break;
                        }
                        return d;
                    }
                case "SET":
                    if (pos + 1 < t.Count && t[pos + 1].Clase == Clase.Variable)
                    {
                        var a = new Asignar { Variable = t[pos + 1].Texto };
                        pos += 3;
                        a.Expresion = Juntar(t, ref pos);
                        return a;
                    }
                    break;
                case "IF":
                    {
                        pos++;
                        var si = new Si { Condicion = Juntar(t, ref pos) };
                        si.Entonces = Leer(t, ref pos);
                        while (pos < t.Count && t[pos].Texto == ";") pos++;
                        if (Es(t, pos, "ELSE")) { pos++; si.Sino = Leer(t, ref pos); }
                        return si;
                    }
                case "WHILE":
                    {
                        pos++;
                        var m = new Mientras { Condicion = Juntar(t, ref pos) };
                        m.Cuerpo = Leer(t, ref pos);
                        return m;
                    }
                case "BEGIN":
                    {
                        // BEGIN always opens a block here, so BEGIN TRAN or BEGIN TRY is not read
                        // as SQL Server reads it.
                        pos++;
                        var b = new Bloque();
                        while (true)
                        {
                            while (pos < t.Count && t[pos].Texto == ";") pos++;
                            if (pos >= t.Count || Es(t, pos, "END")) { pos++; break; }
                            b.Sentencias.Add(Leer(t, ref pos));
                        }
                        return b;
                    }
                case "OPEN":
                case "CLOSE":
                case "DEALLOCATE":
                    pos += 2;
                    return new OperarCursor { Accion = w, Nombre = t[pos - 1].Texto };
                case "FETCH":
                    {
                        while (!Es(t, pos, "FROM")) pos++;
                        var f = new OperarCursor { Accion = w, Nombre = t[pos + 1].Texto };
                        pos += 3; // FROM name INTO
                        while (true)
                        {
                            f.Destinos.Add(t[pos++].Texto);
                            if (pos < t.Count && t[pos].Texto == ",") pos++; else break;
                        }
                        return f;
                    }
            }
            return new Simple { Tokens = Juntar(t, ref pos) };
        }

        /// <summary>Takes the tokens of one statement (or one condition), up to where the next begins.</summary>
        static List<Token> Juntar(List<Token> t, ref int pos)
        {
            var r = new List<Token>();
            int prof = 0, casos = 0;
            string primera = t[pos].Mayus;
            bool conSet = false, conValues = false;
            while (pos < t.Count)
            {
                var k = t[pos];
                string w = k.Mayus;
                if (prof == 0 && casos == 0 && r.Count > 0)
                {
                    if (k.Texto == ";") break;
                    if (w != null && Inicios.Contains(w))
                    {
                        string previa = r[r.Count - 1].Mayus;
                        bool sigue = (w == "SELECT" && (previa == "UNION" || previa == "ALL" || previa == "AS" || (primera == "INSERT" && !conValues)))
                                     || (w == "SET" && primera == "UPDATE" && !conSet);
                        if (!sigue) break;
                    }
                }
                if (k.Texto == "(") prof++;
                else if (k.Texto == ")") prof--;
                else if (w == "CASE") casos++;
                else if (w == "END" && casos > 0) casos--;
                else if (w == "SET") conSet = true;
                else if (w == "VALUES") conValues = true;
                r.Add(k);
                pos++;
            }
            return r;
        }

        // ---------------------------------------------------------------- interpreter
        void Correr(Sentencia s)
        {
            switch (s)
            {
                case Bloque b: foreach (var x in b.Sentencias) Correr(x); break;
                case Declarar d:
                    foreach (var (nombre, tipo) in d.Variables) { vars[nombre] = null; tipos[nombre] = TipoPg(tipo); }
                    break;
                case Cursor c: cursores[c.Nombre] = c.Consulta; break;
                case Asignar a:
                    {
                        tipos.TryGetValue(a.Variable, out var tipo);
                        var sql = "SELECT " + (tipo == null ? "(" + Traducir(a.Expresion) + ")" : "CAST((" + (tipo == "timestamp" ? Fecha(a.Expresion) : Traducir(a.Expresion)) + ") AS " + tipo + ")");
                        var v = Consultar(sql).Filas.Select(f => f[0]).FirstOrDefault();
                        // A CHAR variable compares as T-SQL does, without its trailing spaces.
                        vars[a.Variable] = v is string texto && tipo != null && tipo.StartsWith("char", StringComparison.OrdinalIgnoreCase) ? texto.TrimEnd(' ') : v;
                        break;
                    }
                case Si si:
                    if (Cierto(si.Condicion)) Correr(si.Entonces);
                    else if (si.Sino != null) Correr(si.Sino);
                    break;
                case Mientras m:
                    while (Cierto(m.Condicion)) Correr(m.Cuerpo);
                    break;
                case OperarCursor o:
                    // OPEN reads every row at once, as a STATIC cursor does in SQL Server. CLOSE
                    // and DEALLOCATE do nothing here, so a FETCH after CLOSE still returns rows,
                    // where SQL Server reports that the cursor is not open.
                    if (o.Accion == "OPEN") abiertos[o.Nombre] = new Queue<object[]>(Consultar(Traducir(cursores[o.Nombre])).Filas);
                    else if (o.Accion == "FETCH")
                    {
                        var cola = abiertos[o.Nombre];
                        vars["@@FETCH_STATUS"] = cola.Count > 0 ? 0 : -1;
                        if (cola.Count > 0)
                        {
                            var fila = cola.Dequeue();
                            for (int i = 0; i < o.Destinos.Count; i++) vars[o.Destinos[i]] = fila[i];
                        }
                    }
                    break;
                case Simple x: CorrerSimple(x.Tokens); break;
            }
        }

        bool Cierto(List<Token> condicion) =>
            Convert.ToInt32(Consultar("SELECT CASE WHEN " + Traducir(condicion) + " THEN 1 ELSE 0 END").Filas[0][0]) == 1;

        void CorrerSimple(List<Token> t)
        {
            // SELECT @a = x, @b = y FROM ...: the variables take the values of the last row.
            if (t[0].Mayus == "SELECT" && t.Count > 2 && t[1].Clase == Clase.Variable && t[2].Texto == "=")
            {
                var destinos = new List<string>();
                var resto = new List<Token> { t[0] };
                int prof = 0;
                for (int i = 1; i < t.Count; i++)
                {
                    if (t[i].Texto == "(") prof++; else if (t[i].Texto == ")") prof--;
                    if (prof == 0 && t[i].Clase == Clase.Variable && i + 1 < t.Count && t[i + 1].Texto == "=" && (t[i - 1].Texto == "," || i == 1))
                    { destinos.Add(t[i].Texto); i++; continue; }
                    resto.Add(t[i]);
                }
                var filas = Consultar(Traducir(resto)).Filas;
                if (filas.Count > 0)
                    for (int i = 0; i < destinos.Count; i++) vars[destinos[i]] = filas[filas.Count - 1][i];
                return;
            }
            using (var cmd = new NpgsqlCommand(Traducir(t), pg))
            using (var rd = cmd.ExecuteReader())
            {
                if (rd.FieldCount > 0) salida.Items.Add(Leer(rd, t));
                else salida.Items.Add((long)Math.Max(rd.RecordsAffected, 0));
            }
        }

        Conjunto Consultar(string sql)
        {
            using (var cmd = new NpgsqlCommand(sql, pg))
            using (var rd = cmd.ExecuteReader())
                return Leer(rd, null);
        }

        static Conjunto Leer(NpgsqlDataReader rd, List<Token> fuente)
        {
            var c = new Conjunto();
            var esquema = rd.GetColumnSchema();
            var nombres = new Dictionary<string, string>();
            if (fuente != null)
                foreach (var k in fuente)
                    if ((k.Clase == Clase.Palabra || k.Clase == Clase.Citada) && !nombres.ContainsKey(k.Texto.ToLowerInvariant()))
                        nombres[k.Texto.ToLowerInvariant()] = k.Texto;
            for (int i = 0; i < rd.FieldCount; i++)
            {
                string n = rd.GetName(i);
                // A name absent from the statement, as with SELECT *, comes back upper-cased,
                // unlike SQL Server, which returns the column's own case.
                c.Columnas.Add(new Columna
                {
                    Nombre = n == "?column?" ? "" : nombres.TryGetValue(n, out var o) ? o : n.ToUpperInvariant(),
                    // A date goes back as a date, as DATE does in SQL Server.
                    Tipo = rd.GetFieldType(i) == typeof(DateOnly) ? typeof(DateTime) : rd.GetFieldType(i),
                    Escala = esquema[i].NumericScale ?? -1
                });
            }
            while (rd.Read())
            {
                var fila = new object[rd.FieldCount];
                rd.GetValues(fila);
                for (int i = 0; i < fila.Length; i++)
                    if (fila[i] is DBNull) fila[i] = null;
                    else if (fila[i] is DateOnly fecha) fila[i] = fecha.ToDateTime(TimeOnly.MinValue);
                c.Filas.Add(fila);
            }
            return c;
        }

        // ---------------------------------------------------------------- translation
        static string TipoPg(string tipo)
        {
            var m = Regex.Match(tipo, @"^(\w+)(.*)$");
            string b = m.Groups[1].Value.ToUpperInvariant();
            switch (b)
            {
                case "DATETIME": case "SMALLDATETIME": return "timestamp";
                // BIT and TINYINT become smallint, so a bit reads back as Int16, not Boolean. A
                // bit set to 2 stays 2, where SQL Server stores 1, and a tinyint accepts -1, which
                // SQL Server rejects.
                case "BIT": case "TINYINT": return "smallint";
                case "NVARCHAR": return "varchar" + m.Groups[2].Value;
                case "NCHAR": return "char" + m.Groups[2].Value;
                case "MONEY": return "numeric(19,4)";
                default: return tipo;
            }
        }

        /// <summary>A value written into the SQL: numbers and dates typed, text as an untyped literal.</summary>
        static string Literal(object v)
        {
            switch (v)
            {
                case null: return "NULL";
                // Times written with a. m. or p. m. are rewritten in every text value, so '07:15
                // p. m.' becomes '07:15 pM' even in plain text, which SQL Server keeps unchanged.
                case string s: return "'" + AmPm.Replace(s, "$1 $3M").Replace("'", "''") + "'";
                case DateTime d: return "CAST('" + d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "' AS timestamp)";
                case bool b: return b ? "1" : "0";
                case IFormattable f:
                    string x = f.ToString(null, CultureInfo.InvariantCulture);
                    return x.StartsWith("-") ? "(" + x + ")" : x;
                default: return "'" + v + "'";
            }
        }

        static readonly Regex AmPm = new Regex(@"(\d{1,2}:\d{2}(:\d{2})?)\s*([aApP])\.\s*[mM]\.");

        string Traducir(List<Token> t)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < t.Count; i++)
            {
                var k = t[i];
                string w = k.Mayus;
                string s;
                if (k.Clase == Clase.Variable)
                {
                    // An @@ name not in vars gives NULL, so @@ROWCOUNT reads as NULL here, unlike
                    // SQL Server; only @@FETCH_STATUS is set, by FETCH.
                    if (!vars.TryGetValue(k.Texto, out var v) && !k.Texto.StartsWith("@@"))
                        throw new Exception("Must declare the scalar variable \"" + k.Texto + "\".");
                    s = Literal(v);
                }
                else if (k.Clase == Clase.Citada) s = "\"" + k.Texto.ToLowerInvariant() + "\"";
                else if (k.Clase == Clase.Texto) s = Literal(k.Texto);
                else if (w == "ISNULL") s = "COALESCE";
                else if ((w == "VARCHAR" || w == "NVARCHAR") && i + 2 < t.Count && t[i + 2].Mayus == "MAX") { s = "text"; i += 3; }
                else if (w == "DATETIME" || w == "BIT" || w == "NVARCHAR" || w == "TINYINT") s = TipoPg(w);
                else if (w == "INSERT" && !Es(t, i + 1, "INTO")) s = "INSERT INTO";
                else if (w == "CAST")
                {
                    // CAST(x AS type): only the type needs translating.
                    var args = Argumentos(t, ref i, "AS");
                    string tipo = TipoPg(string.Concat(args[1].Select(a => a.Texto)));
                    s = "CAST(" + (tipo == "timestamp" ? Fecha(args[0]) : Traducir(args[0])) + " AS " + tipo + ")";
                }
                else if (w == "CONVERT")
                {
                    var args = Argumentos(t, ref i, ",");
                    string tipo = TipoPg(string.Concat(args[0].Select(a => a.Texto)));
                    string expr = Traducir(args[1]);
                    // With a style, any character target gives DD/MM/YYYY whatever the style
                    // number, unlike SQL Server, where 103 gives that but 112 gives yyyymmdd; for
                    // other targets the style is ignored.
                    if (args.Count < 3) s = "CAST(" + expr + " AS " + tipo + ")";
                    else if (tipo.StartsWith("varchar", StringComparison.OrdinalIgnoreCase) || tipo.StartsWith("char", StringComparison.OrdinalIgnoreCase))
                        s = "to_char(CAST(" + expr + " AS timestamp), 'DD/MM/YYYY')";
                    else s = "CAST(CAST(CAST(" + expr + " AS text) AS timestamp) AS " + tipo + ")";
                }
                else s = k.Texto;
                sb.Append(s).Append(' ');
            }
            return sb.ToString();
        }

        /// <summary>An expression read as a date: T-SQL reads an empty string, literal or variable, as 01/01/1900.</summary>
        string Fecha(List<Token> t)
        {
            object v = t.Count != 1 ? null : t[0].Clase == Clase.Texto ? t[0].Texto : t[0].Clase == Clase.Variable ? vars.GetValueOrDefault(t[0].Texto) : null;
            return v is string texto && texto.Trim() == "" ? "'1900-01-01'" : Traducir(t);
        }

        /// <summary>Splits the parenthesised arguments of a call at top-level separators; i ends on the ')'.</summary>
        static List<List<Token>> Argumentos(List<Token> t, ref int i, string separador)
        {
            var args = new List<List<Token>> { new List<Token>() };
            int prof = 0;
            for (i = i + 2; i < t.Count; i++)
            {
                if (t[i].Texto == "(") prof++;
                else if (t[i].Texto == ")") { if (prof == 0) break; prof--; }
                if (prof == 0 && (t[i].Texto == separador || t[i].Mayus == separador) && (separador != "AS" || args.Count == 1))
                { args.Add(new List<Token>()); continue; }
                args[args.Count - 1].Add(t[i]);
            }
            return args;
        }
    }
}
