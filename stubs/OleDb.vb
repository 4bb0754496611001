' Stand-in for System.Data.OleDb (Mono's OLE DB provider only throws NotImplementedException).
' OleDbConnection, OleDbCommand, OleDbDataAdapter, OleDbParameter(Collection), OleDbType and
' OleDbTransaction, with the members the program calls. The SQL (Jet or T-SQL) is rewritten for
' SQLite and run through Mono.Data.Sqlite:
'   Jet "Data Source=<file>"            opens that SQLite file;
'   sqloledb "Initial Catalog=<name>"   opens the SQLite file <name> in the current directory;
'   Jet text "Extended Properties='text;HDR=..;FMT=..'", "Data Source=<folder>",
'   "SELECT * FROM [file]"              reads that delimited file (schema.ini Format/ColNameHeader).
' Dates are kept as text 'yyyy-MM-dd HH:mm:ss'; booleans as -1/0.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        Empty = 0
        SmallInt = 2
        [Integer] = 3
        [Single] = 4
        [Double] = 5
        Currency = 6
        [Date] = 7
        [Boolean] = 11
        [Decimal] = 14
        BigInt = 20
        [Char] = 129
        WChar = 130
        DBTimeStamp = 135
        VarChar = 200
        VarWChar = 202
        LongVarWChar = 203
    End Enum

    ' Only declared as a type by the data layer; nothing begins a transaction.
    Public NotInheritable Class OleDbTransaction
        Private Sub New()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Value As Object
        Public Property SourceColumn As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal nome As String, ByVal tipo As OleDbType)
            ParameterName = nome
            OleDbType = tipo
        End Sub

        Public Sub New(ByVal nome As String, ByVal valor As Object)
            ParameterName = nome
            Value = valor
        End Sub
    End Class

    ' Bound by position to the "?" placeholders, as OLE DB does (names are not looked at).
    Public Class OleDbParameterCollection
        Inherits ObjectModel.Collection(Of OleDbParameter)

        Public Shadows Function Add(ByVal p As OleDbParameter) As OleDbParameter
            MyBase.Add(p)
            Return p
        End Function

        Public Function AddWithValue(ByVal nome As String, ByVal valor As Object) As OleDbParameter
            Return Add(New OleDbParameter(nome, valor))
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal nome As String) As OleDbParameter
            Get
                Return Items.FirstOrDefault(Function(p) String.Equals(p.ParameterName, nome, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class OleDbConnection
        Inherits MarshalByRefObject
        Implements IDisposable

        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection
        Friend PastaTexto As String          ' Jet text driver: the folder of the files
        Private _Aberta As Boolean
        Private Shared _Registadas As Boolean
        Private _Colunas As Dictionary(Of String, Boolean)   ' column name -> declared date/time in some table

        Public Sub New()
        End Sub

        Public Sub New(ByVal strLigacao As String)
            ConnectionString = strLigacao
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(_Aberta, ConnectionState.Open, ConnectionState.Closed)
            End Get
        End Property

        Public Sub Open()
            If _Aberta Then Throw New InvalidOperationException("A ligação já está aberta.")
            Dim fornecedor As String = Valor("Provider").ToLowerInvariant()
            Dim fonte As String = Valor("Data Source")
            If Valor("Extended Properties").ToLowerInvariant().Contains("text") Then
                Dim pasta As String = Caminho(fonte)
                If fonte = "" OrElse Not IO.Directory.Exists(pasta) Then Throw New InvalidOperationException("'" & fonte & "' não é um caminho válido.")
                PastaTexto = pasta
                _Aberta = True
                Return
            End If
            Dim ficheiro As String = If(fornecedor.Contains("sqloledb") OrElse fornecedor.Contains("sqlncli"), Valor("Initial Catalog"), fonte)
            If ficheiro = "" Then Throw New InvalidOperationException("Não foi indicada a base de dados na linha de ligação.")
            ficheiro = Caminho(ficheiro)
            If Not IO.File.Exists(ficheiro) Then Throw New IO.FileNotFoundException("Não foi possível encontrar o ficheiro '" & ficheiro & "'.", ficheiro)
            If Not _Registadas Then
                SqliteFunction.RegisterFunction(GetType(FuncaoVB))
                _Registadas = True
            End If
            Sqlite = New SqliteConnection("Data Source=" & ficheiro)
            Sqlite.Open()
            Using c As SqliteCommand = Sqlite.CreateCommand()
                c.CommandText = "PRAGMA busy_timeout=10000"
                c.ExecuteNonQuery()
            End Using
            _Aberta = True
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
            PastaTexto = Nothing
            _Colunas = Nothing
            _Aberta = False
        End Sub

        ' True for a column that the file declares, in every table that has it, as not date/time.
        Friend Function ColunaTexto(ByVal nome As String) As Boolean
            If _Colunas Is Nothing Then
                _Colunas = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
                Using c As SqliteCommand = Sqlite.CreateCommand()
                    c.CommandText = "SELECT p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table'"
                    Using rd As SqliteDataReader = c.ExecuteReader()
                        While rd.Read()
                            Dim data As Boolean = False
                            _Colunas.TryGetValue(rd.GetString(0), data)
                            _Colunas(rd.GetString(0)) = data OrElse SqlJet.Categoria(rd.GetString(1)) = "D"c
                        End While
                    End Using
                End Using
            End If
            Dim eData As Boolean
            Return _Colunas.TryGetValue(nome.Trim("["c, "]"c, """"c), eData) AndAlso Not eData
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ' A Windows path from the program is also tried with "/" (MONO_IOMAP does not reach SQLite).
        Private Shared Function Caminho(ByVal p As String) As String
            If p = "" OrElse IO.File.Exists(p) OrElse IO.Directory.Exists(p) Then Return p
            Return p.Replace("\"c, "/"c)
        End Function

        ' Value of one key of the connection string (keys without case; values may be quoted).
        Friend Function Valor(ByVal chave As String) As String
            Dim b As New Common.DbConnectionStringBuilder()
            Dim v As Object = Nothing
            Try
                b.ConnectionString = If(ConnectionString, "")
            Catch ex As ArgumentException
            End Try
            Return If(b.TryGetValue(chave, v), CStr(v).Trim(), "")
        End Function
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal strSql As String, ByVal cx As OleDbConnection)
            CommandText = strSql
            Connection = cx
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using c As SqliteCommand = Comando()
                Return c.ExecuteNonQuery()
            End Using
        End Function

        ' First column of the first row, typed as Fill types it; Nothing when no row comes back.
        Public Function ExecuteScalar() As Object
            Dim dt As New DataTable
            Preencher(dt)
            If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then Return Nothing
            Return dt.Rows(0)(0)
        End Function

        Private Function Comando() As SqliteCommand
            If Connection Is Nothing OrElse Connection.Sqlite Is Nothing Then Throw New InvalidOperationException("O comando precisa de uma ligação aberta.")
            Dim c As SqliteCommand = Connection.Sqlite.CreateCommand()
            c.CommandText = SqlJet.Traduzir(CommandText, AddressOf Connection.ColunaTexto)
            For i As Integer = 0 To Parameters.Count - 1
                c.Parameters.AddWithValue("@p" & (i + 1), SqlJet.ValorParametro(Parameters(i).Value))
            Next
            Return c
        End Function

        ' Runs the statement (also INSERT/UPDATE/DELETE, which give no columns) into dt.
        Friend Function Preencher(ByVal dt As DataTable) As Integer
            If Connection IsNot Nothing AndAlso Connection.PastaTexto IsNot Nothing Then Return TextoJet.Ler(Connection, CommandText, dt)
            Using c As SqliteCommand = Comando()
                Using rd As SqliteDataReader = c.ExecuteReader()
                    Return SqlJet.Carregar(rd, dt)
                End Using
            End Using
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand
        Public Property InsertCommand As OleDbCommand
        Public Property UpdateCommand As OleDbCommand
        Public Property DeleteCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal strSql As String, ByVal cx As OleDbConnection)
            SelectCommand = New OleDbCommand(strSql, cx)
        End Sub

        Public Sub New(ByVal strSql As String, ByVal strLigacao As String)
            SelectCommand = New OleDbCommand(strSql, New OleDbConnection(strLigacao))
        End Sub

        ' As the real adapter: a closed connection is opened for the fill and closed again.
        Public Function Fill(ByVal dt As DataTable) As Integer
            Dim cx As OleDbConnection = SelectCommand.Connection
            Dim abrir As Boolean = cx IsNot Nothing AndAlso cx.State = ConnectionState.Closed
            If abrir Then cx.Open()
            Try
                Return SelectCommand.Preencher(dt)
            Finally
                If abrir Then cx.Close()
            End Try
        End Function

        Public Function Fill(ByVal ds As DataSet) As Integer
            If Not ds.Tables.Contains("Table") Then ds.Tables.Add("Table")
            Return Fill(ds.Tables("Table"))
        End Function
    End Class

    ' The SQL the program sends, made into SQLite's; the values going in and coming out.
    Friend NotInheritable Class SqlJet
        Friend Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly FormatosIso As String() = {"yyyy-M-d", "yyyy-M-d H:m", "yyyy-M-d H:m:s", "yyyy-M-d H:m:s.FFFFFFF",
            "yyyy-M-d h:m tt", "yyyy-M-d h:m:s tt", "yyyy-M-dTH:m:s", "yyyy-M-dTH:m:s.FFFFFFF", "H:m", "H:m:s", "h:m tt", "h:m:s tt"}
        Private Shared ReadOnly FormatosUS As String() = {"M/d/yyyy", "M/d/yyyy H:m", "M/d/yyyy H:m:s", "M/d/yyyy h:m tt", "M/d/yyyy h:m:s tt",
            "yyyy/M/d", "yyyy/M/d H:m", "yyyy/M/d H:m:s"}
        Private Shared ReadOnly Chaves As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "select", "from", "where", "and", "or", "not", "on", "as", "by", "group", "order", "having", "union", "all", "set",
            "values", "into", "when", "then", "else", "end", "case", "between", "in", "is", "like", "join", "inner", "left",
            "right", "outer", "full", "cross", "update", "delete", "insert", "limit", "distinct", "asc", "desc", "exists", "top"}
        ' Functions done by FuncaoVB: the call f(a, b) becomes VBF('f', a, b).
        Private Shared ReadOnly Funcoes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "dateadd", "datepart", "datediff", "isnull", "iif", "year", "month", "day", "dateserial", "date", "now", "format",
            "cvdate", "int", "str", "right"}
        Private Shared ReadOnly Comparacoes As New HashSet(Of String) From {"=", "<", ">", "<=", ">=", "<>", "!="}

        Friend Shared Function TextoData(ByVal d As Date) As String
            Dim t As Long = ((d.Ticks + TimeSpan.TicksPerSecond \ 2) \ TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond
            Return New Date(t).ToString("yyyy-MM-dd HH:mm:ss", Inv)
        End Function

        ' A date/time text (ISO, time only, and with us=True also m/d/yyyy); a time alone is on 1899-12-30.
        Friend Shared Function LerData(ByVal s As String, ByVal us As Boolean) As Date?
            Dim d As Date
            Dim estilo As DateTimeStyles = DateTimeStyles.NoCurrentDateDefault Or DateTimeStyles.AllowWhiteSpaces
            s = s.Trim()
            If s.Length < 3 OrElse Not Char.IsDigit(s(0)) Then Return Nothing
            If DateTime.TryParseExact(s, FormatosIso, Inv, estilo, d) OrElse (us AndAlso DateTime.TryParseExact(s, FormatosUS, Inv, estilo, d)) Then
                If d.Year = 1 Then d = New Date(1899, 12, 30).Add(d.TimeOfDay)
                Return d
            End If
            Return Nothing
        End Function

        Friend Shared Function ParaData(ByVal v As Object) As Date?
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            If TypeOf v Is Date Then Return CDate(v)
            If TypeOf v Is String Then
                Dim d As Date? = LerData(CStr(v), True)
                If d.HasValue Then Return d
                Dim n As Double
                If Double.TryParse(CStr(v), NumberStyles.Float, Inv, n) Then Return Date.FromOADate(n)
                Dim r As Date
                If DateTime.TryParse(CStr(v), Inv, DateTimeStyles.None, r) Then Return r
                Return Nothing
            End If
            If TypeOf v Is Byte() Then Return Nothing
            Return Date.FromOADate(Convert.ToDouble(v, Inv))
        End Function

        ' A number, or a date text as its day number (Access adds and counts dates as numbers).
        Friend Shared Function Numero(ByVal v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            If TypeOf v Is Long OrElse TypeOf v Is Double Then Return v
            Dim s As String = CStr(v)
            Dim n As Double
            If Double.TryParse(s, NumberStyles.Float, Inv, n) Then Return If(n = Math.Floor(n) AndAlso Math.Abs(n) < 1.0E+18, CObj(CLng(n)), CObj(n))
            Dim d As Date? = LerData(s, True)
            If d.HasValue Then Return d.Value.ToOADate()
            Return Nothing
        End Function

        Friend Shared Function ValorParametro(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return TextoData(CDate(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), -1L, 0L)
            Return v
        End Function

        ' A date text written in the SQL ('2024-01-05', '2024-01-05 08:00', '08:00', '1/5/2024', ...) in the stored form.
        Private Shared Function LiteralNormalizado(ByVal s As String) As String
            If s.Length < 5 OrElse s.Length > 40 OrElse Not s.EndsWith("'") Then Return s
            Dim dentro As String = s.Substring(1, s.Length - 2)
            If dentro.IndexOfAny({":"c, "-"c, "/"c}) < 0 Then Return s
            Dim d As Date? = LerData(dentro, True)
            Return If(d.HasValue, "'" & TextoData(d.Value) & "'", s)
        End Function


        Friend Shared Function Traduzir(ByVal sql As String, ByVal texto As Func(Of String, Boolean)) As String
            Dim t As List(Of String) = Separar(If(sql, ""))
            Literais(t, texto)
            Declaracoes(t)
            ChamadasFuncoes(t)
            Somas(t)
            Return String.Join(" ", t)
        End Function

        ' Tokens: 'strings', names (a.b, [x].[y], "x", t.*), numbers, operators. #dates# become
        ' 'strings' in the stored form and "?" becomes @p1, @p2, ...
        Private Shared ReadOnly Fichas As New Regex("\s+|'(?:[^']|'')*'?|#[^#]*#|" &
            "(?:\[[^\]]*\]|""[^""]*""|[\p{L}_@][\p{L}\p{N}_@$]*)(?:\.(?:\[[^\]]*\]|""[^""]*""|[\p{L}_][\p{L}\p{N}_$]*|\*))*|" &
            "(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?|<=|>=|<>|!=|\|\||.", RegexOptions.Singleline)

        Private Shared Function Separar(ByVal sql As String) As List(Of String)
            Dim t As New List(Of String)
            Dim nParam As Integer = 0
            For Each m As Match In Fichas.Matches(sql)
                Dim s As String = m.Value
                If Char.IsWhiteSpace(s(0)) Then Continue For
                If s(0) = "#"c AndAlso s.Length > 2 AndAlso LerData(s.Substring(1, s.Length - 2), True).HasValue Then
                    s = "'" & TextoData(LerData(s.Substring(1, s.Length - 2), True).Value) & "'"
                ElseIf s = "?" Then
                    nParam += 1
                    s = "@p" & nParam
                End If
                t.Add(s)
            Next
            Return t
        End Function

        ' Puts each 'text' that reads as a date in the stored form, except where it goes into (INSERT ... (a, b)
        ' VALUES (...)) or is compared with a column for which texto is True: that text stays as written.
        Private Shared Sub Literais(ByVal t As List(Of String), ByVal texto As Func(Of String, Boolean))
            Dim colunas As New List(Of String), nivel As Integer = -1, posicao As Integer = 0
            For i As Integer = 0 To t.Count - 1
                If Igual(t, i, "values") AndAlso i > 0 AndAlso t(i - 1) = ")" Then
                    Dim ini As Integer = Par(t, i - 1, -1)
                    colunas = t.GetRange(ini + 1, i - ini - 2).Where(Function(x) x <> ",").ToList()
                    nivel = 0
                ElseIf nivel >= 0 AndAlso t(i) = "(" Then
                    nivel += 1
                    If nivel = 1 Then posicao = 0
                ElseIf nivel >= 0 AndAlso t(i) = ")" Then
                    nivel -= 1
                ElseIf nivel = 1 AndAlso t(i) = "," Then
                    posicao += 1
                ElseIf nivel = 0 AndAlso t(i) <> "," Then
                    nivel = -1
                End If
                If t(i)(0) <> "'"c Then Continue For
                Dim coluna As String = ""
                If nivel = 1 AndAlso posicao < colunas.Count Then coluna = colunas(posicao)
                If i >= 2 AndAlso (Comparacoes.Contains(t(i - 1)) OrElse Igual(t, i - 1, "like")) AndAlso EhNome(t(i - 2)) Then coluna = t(i - 2)
                If i + 2 < t.Count AndAlso Comparacoes.Contains(t(i + 1)) AndAlso EhNome(t(i + 2)) Then coluna = t(i + 2)
                If coluna = "" OrElse Not texto(UltimaParte(coluna)) Then t(i) = LiteralNormalizado(t(i))
            Next
        End Sub

        Private Shared Function EhNome(ByVal s As String) As Boolean
            Return s.Length > 0 AndAlso (Char.IsLetter(s(0)) OrElse s(0) = "_"c OrElse s(0) = "["c OrElse s(0) = """"c)
        End Function

        Private Shared Function Igual(ByVal t As List(Of String), ByVal i As Integer, ByVal s As String) As Boolean
            Return i >= 0 AndAlso i < t.Count AndAlso String.Equals(t(i), s, StringComparison.OrdinalIgnoreCase)
        End Function

        ' Index of the token that closes (passo 1) or opens (passo -1) the group at i: ( ) or CASE END.
        Private Shared Function Par(ByVal t As List(Of String), ByVal i As Integer, ByVal passo As Integer) As Integer
            Dim nivel As Integer = 0
            Do
                If t(i) = "(" OrElse Igual(t, i, "case") Then nivel += passo
                If t(i) = ")" OrElse Igual(t, i, "end") Then nivel -= passo
                If nivel = 0 OrElse i + passo < 0 OrElse i + passo >= t.Count Then Return i
                i += passo
            Loop
        End Function

        Private Shared Function Separa(ByVal s As String) As Boolean
            Return s = "(" OrElse s = ")" OrElse s = "," OrElse s = ";" OrElse Comparacoes.Contains(s) OrElse Chaves.Contains(s)
        End Function

        ' True/False, dbo., DELETE without FROM, SET T.Campo=, UPDATE T ... FROM T, TOP n (also in
        ' subqueries) -> LIMIT n.
        Private Shared Sub Declaracoes(ByVal t As List(Of String))
            Dim uniao As Boolean = t.Exists(Function(x) String.Equals(x, "union", StringComparison.OrdinalIgnoreCase))
            Dim i As Integer = 0
            While i < t.Count
                Dim s As String = t(i)
                If uniao AndAlso Igual(t, i, "select") Then
                    ' in a UNION, ORDER BY Campo only finds T.Campo given as "T.Campo AS Campo"
                    Dim j As Integer = i + 1, nivel As Integer = 0, inicio As Boolean = True
                    If Igual(t, j, "distinct") Then j += 1
                    If Igual(t, j, "top") Then j += 2
                    While j < t.Count - 1 AndAlso nivel >= 0 AndAlso Not (nivel = 0 AndAlso Igual(t, j, "from"))
                        If t(j) = "(" Then nivel += 1
                        If t(j) = ")" Then nivel -= 1
                        If inicio AndAlso nivel = 0 AndAlso EhNome(t(j)) AndAlso t(j).Contains(".") AndAlso Not t(j).EndsWith("*") AndAlso (t(j + 1) = "," OrElse Igual(t, j + 1, "from")) Then
                            t.InsertRange(j + 1, {"AS", UltimaParte(t(j))})
                        End If
                        inicio = nivel = 0 AndAlso t(j) = ","
                        j += 1
                    End While
                End If
                If Igual(t, i, "true") Then
                    t(i) = "-1"
                ElseIf Igual(t, i, "false") Then
                    t(i) = "0"
                ElseIf s.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then
                    t(i) = s.Substring(4)
                ElseIf Igual(t, i, "delete") AndAlso i + 1 < t.Count AndAlso EhNome(t(i + 1)) AndAlso Not Igual(t, i + 1, "from") Then
                    t.Insert(i + 1, "FROM")
                ElseIf Igual(t, i, "set") Then
                    Dim j As Integer = i + 1, nivel As Integer = 0, alvo As Boolean = True
                    While j < t.Count
                        If t(j) = "(" Then nivel += 1
                        If t(j) = ")" Then nivel -= 1
                        If nivel < 0 OrElse t(j) = ";" OrElse (nivel = 0 AndAlso (Igual(t, j, "where") OrElse Igual(t, j, "from"))) Then Exit While
                        If alvo AndAlso EhNome(t(j)) Then t(j) = UltimaParte(t(j))
                        alvo = nivel = 0 AndAlso t(j) = ","
                        j += 1
                    End While
                    ' T-SQL "UPDATE T SET ... FROM T WHERE": that FROM names the target itself.
                    If i > 0 AndAlso Igual(t, j, "from") AndAlso Igual(t, j + 1, t(i - 1)) AndAlso (j + 2 = t.Count OrElse Igual(t, j + 2, "where")) Then t.RemoveRange(j, 2)
                ElseIf Igual(t, i, "top") AndAlso i + 1 < t.Count AndAlso (Igual(t, i - 1, "select") OrElse Igual(t, i - 1, "distinct") OrElse Igual(t, i - 1, "all")) Then
                    Dim quantos As String = t(i + 1)
                    Dim tirar As Integer = 2
                    If quantos = "(" AndAlso i + 3 < t.Count Then
                        quantos = t(i + 2)
                        tirar = 4
                    End If
                    t.RemoveRange(i, tirar)
                    Dim j As Integer = i, nivel As Integer = 0
                    While j < t.Count
                        If t(j) = "(" Then nivel += 1
                        If t(j) = ")" Then nivel -= 1
                        If nivel < 0 OrElse t(j) = ";" OrElse (nivel = 0 AndAlso Igual(t, j, "union")) Then Exit While
                        j += 1
                    End While
                    t.InsertRange(j, {"LIMIT", quantos})
                    Continue While
                End If
                i += 1
            End While
        End Sub

        Private Shared Function UltimaParte(ByVal nome As String) As String
            Dim dentro As Boolean = False
            For k As Integer = nome.Length - 1 To 0 Step -1
                If nome(k) = "]"c OrElse nome(k) = "["c Then dentro = nome(k) = "]"c
                If nome(k) = "."c AndAlso Not dentro Then Return nome.Substring(k + 1)
            Next
            Return nome
        End Function

        ' Cast(x As T) -> VBF('cast', x, 'T'); f(...) -> VBF('f', ...); the unit of DateAdd/DatePart/DateDiff as 'text'.
        Private Shared Sub ChamadasFuncoes(ByVal t As List(Of String))
            Dim i As Integer = -1
            While i < t.Count - 2
                i += 1
                If t(i + 1) <> "(" OrElse Not EhNome(t(i)) Then Continue While
                Dim nome As String = t(i).ToLowerInvariant()
                If nome = "cast" Then
                    Dim fim As Integer = Par(t, i + 1, 1), como As Integer = -1, nivel As Integer = 0
                    For j As Integer = i + 1 To fim
                        If t(j) = "(" Then nivel += 1
                        If t(j) = ")" Then nivel -= 1
                        If nivel = 1 AndAlso Igual(t, j, "as") Then como = j
                    Next
                    If como < 0 Then Continue While
                    Dim tipo As String = "'" & String.Join("", t.GetRange(como + 1, fim - como - 1)).ToLowerInvariant() & "'"
                    t.RemoveRange(como, fim - como)
                    t.InsertRange(como, {",", tipo})
                    t(i) = "VBF"
                    t.InsertRange(i + 2, {"'cast'", ","})
                ElseIf Funcoes.Contains(nome) Then
                    t(i) = "VBF"
                    If t(i + 2) = ")" Then
                        t.Insert(i + 2, "'" & nome & "'")
                    Else
                        t.InsertRange(i + 2, {"'" & nome & "'", ","})
                        If nome.StartsWith("date") AndAlso nome <> "dateserial" AndAlso EhNome(t(i + 4)) AndAlso i + 5 < t.Count AndAlso t(i + 5) = "," Then
                            t(i + 4) = "'" & t(i + 4).Trim(""""c, "["c, "]"c) & "'"
                        End If
                    End If
                End If
            End While
        End Sub

        ' a + b -> VBF('soma', a, b): T-SQL and Jet add numbers, add days to dates and join strings with "+".
        Private Shared Sub Somas(ByVal t As List(Of String))
            Dim i As Integer = 1
            While i < t.Count - 1
                If t(i) = "+" AndAlso FimOperando(t(i - 1)) Then
                    ' left operand: back to "(", ",", a comparison or a keyword
                    Dim ini As Integer = i - 1
                    While ini >= 0
                        If t(ini) = ")" OrElse Igual(t, ini, "end") Then
                            ini = Par(t, ini, -1)
                            If ini > 0 AndAlso t(ini) = "(" AndAlso EhNome(t(ini - 1)) AndAlso Not Chaves.Contains(t(ini - 1)) Then ini -= 1
                        ElseIf Separa(t(ini)) Then
                            Exit While
                        End If
                        ini -= 1
                    End While
                    ini += 1
                    ' right operand: up to the next "+"/"-", ",", ")", a comparison or a keyword
                    Dim fim As Integer = i + 1
                    If t(fim) = "-" OrElse t(fim) = "+" Then fim += 1
                    While fim < t.Count
                        Dim s As String = t(fim)
                        If s = "(" OrElse Igual(t, fim, "case") Then
                            fim = Par(t, fim, 1)
                        ElseIf fim + 1 < t.Count AndAlso t(fim + 1) = "(" AndAlso EhNome(s) AndAlso Not Chaves.Contains(s) Then
                            fim = Par(t, fim + 1, 1)
                        ElseIf s = "+" OrElse s = "-" OrElse Separa(s) Then
                            Exit While
                        End If
                        fim += 1
                    End While
                    If ini < i AndAlso fim > i + 1 Then
                        Dim esquerda As List(Of String) = t.GetRange(ini, i - ini), direita As List(Of String) = t.GetRange(i + 1, fim - i - 1)
                        t.RemoveRange(ini, fim - ini)
                        t.InsertRange(ini, {"VBF", "(", "'soma'", ","}.Concat(esquerda).Concat({","}).Concat(direita).Concat({")"}))
                        i = ini + 4 + esquerda.Count
                    End If
                End If
                i += 1
            End While
        End Sub

        Private Shared Function FimOperando(ByVal s As String) As Boolean
            If s = ")" OrElse s.StartsWith("'") OrElse s.StartsWith("@") OrElse Char.IsDigit(s(0)) Then Return True
            Return EhNome(s) AndAlso (Not Chaves.Contains(s) OrElse String.Equals(s, "end", StringComparison.OrdinalIgnoreCase))
        End Function


        ' Reads every row, then types each column from its declared type (DATETIME -> Date,
        ' INTEGER -> Integer/Long, BOOLEAN -> Boolean, REAL -> Double, TEXT -> String) or, for an
        ' expression, from its values (a stored-form date text -> Date; date texts beside numbers,
        ' as a UNION of a date column and 0 gives, -> Date with the numbers as day numbers).
        Friend Shared Function Carregar(ByVal rd As SqliteDataReader, ByVal dt As DataTable) As Integer
            Dim n As Integer = rd.FieldCount
            If n = 0 Then Return 0
            Dim tipos(n - 1) As Char
            For k As Integer = 0 To n - 1
                tipos(k) = Categoria(rd.GetDataTypeName(k))
            Next
            Dim linhas As New List(Of Object())
            While rd.Read()
                Dim v(n - 1) As Object
                For k As Integer = 0 To n - 1
                    v(k) = Bruto(rd, k, tipos(k))
                Next
                linhas.Add(v)
            End While
            Dim colunas(n - 1) As DataColumn
            Dim nomes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For k As Integer = 0 To n - 1
                Dim tipo As Type = TipoColuna(tipos(k), linhas, k)
                Dim nome As String = rd.GetName(k)
                If nome = "" Then nome = "Expr" & (1000 + k)
                Dim base As String = nome, sufixo As Integer = 0
                While nomes.Contains(nome)
                    sufixo += 1
                    nome = base & sufixo
                End While
                nomes.Add(nome)
                If dt.Columns.Contains(nome) Then
                    colunas(k) = dt.Columns(nome)
                Else
                    colunas(k) = dt.Columns.Add(nome, tipo)
                End If
            Next
            For Each v As Object() In linhas
                Dim r As DataRow = dt.NewRow()
                For k As Integer = 0 To n - 1
                    r(colunas(k)) = Converter(v(k), colunas(k).DataType)
                Next
                dt.Rows.Add(r)
            Next
            Return linhas.Count
        End Function

        Friend Shared Function Categoria(ByVal declarado As String) As Char
            Dim d As String = If(declarado, "").ToUpperInvariant()
            If d.Contains("DATE") OrElse d.Contains("TIME") Then Return "D"c
            If d.Contains("BOOL") OrElse d = "BIT" OrElse d = "YESNO" Then Return "B"c
            If d.Contains("INT") OrElse d = "LONG" OrElse d = "COUNTER" Then Return "I"c
            If d.Contains("CHAR") OrElse d.Contains("TEXT") OrElse d.Contains("CLOB") OrElse d = "MEMO" OrElse d = "STRING" Then Return "S"c
            If d.Contains("REAL") OrElse d.Contains("FLOA") OrElse d.Contains("DOUB") OrElse d.Contains("MONEY") OrElse d.Contains("CURRENCY") OrElse d.Contains("DEC") OrElse d.Contains("NUMERIC") OrElse d = "SINGLE" Then Return "R"c
            Return " "c
        End Function

        ' The stored value (Long, Double, String) whatever the declared type says.
        Private Shared Function Bruto(ByVal rd As SqliteDataReader, ByVal k As Integer, ByVal tipo As Char) As Object
            If rd.IsDBNull(k) Then Return DBNull.Value
            If tipo = " "c Then Return rd.GetValue(k)
            Try
                If tipo = "D"c OrElse tipo = "S"c Then Return rd.GetString(k)
                Return rd.GetDouble(k)
            Catch ex As InvalidCastException
            End Try
            Try
                If tipo = "D"c OrElse tipo = "S"c Then Return rd.GetDouble(k)
                Return rd.GetString(k)
            Catch ex As InvalidCastException
                Return rd.GetValue(k)
            End Try
        End Function

        Private Shared Function TipoColuna(ByVal tipo As Char, ByVal linhas As List(Of Object()), ByVal k As Integer) As Type
            Select Case tipo
                Case "D"c : Return GetType(Date)
                Case "B"c : Return GetType(Boolean)
                Case "S"c : Return GetType(String)
                Case "R"c : Return GetType(Double)
            End Select
            Dim inteiros As Boolean = True, grandes As Boolean = False, numeros As Boolean = True, datas As Boolean = True, algum As Boolean = False
            For Each v As Object() In linhas
                Dim x As Object = v(k)
                If TypeOf x Is DBNull Then Continue For
                algum = True
                If TypeOf x Is Byte() Then Return GetType(Object)
                If TypeOf x Is String Then
                    numeros = False
                    inteiros = False
                    If datas Then datas = CStr(x).Length >= 10 AndAlso CStr(x)(4) = "-"c AndAlso LerData(CStr(x), False).HasValue
                Else
                    Dim d As Double = Convert.ToDouble(x, Inv)
                    If d <> Math.Floor(d) Then inteiros = False
                    If d > Integer.MaxValue OrElse d < Integer.MinValue Then grandes = True
                End If
            Next
            If Not algum Then Return If(tipo = "I"c, GetType(Integer), GetType(Object))
            If inteiros Then Return If(grandes, GetType(Long), GetType(Integer))
            If numeros Then Return GetType(Double)
            If datas Then Return GetType(Date)
            Return If(tipo = "I"c, GetType(Object), GetType(String))
        End Function

        Private Shared Function Converter(ByVal v As Object, ByVal tipo As Type) As Object
            If TypeOf v Is DBNull OrElse tipo Is GetType(Object) Then Return v
            Try
                If tipo Is GetType(Date) Then
                    Dim d As Date? = ParaData(v)
                    Return If(d.HasValue, CObj(d.Value), DBNull.Value)
                End If
                If tipo Is GetType(String) Then Return Convert.ToString(v, Inv)
                If tipo Is GetType(Boolean) Then Return Convert.ToDouble(v, Inv) <> 0
                Return Convert.ChangeType(v, tipo, Inv)
            Catch ex As Exception
                Return DBNull.Value
            End Try
        End Function


        Friend Shared Function Funcao(ByVal nome As String, ByVal a As Object()) As Object
            Dim nulo As Boolean = False
            For k As Integer = 1 To a.Length - 1
                If TypeOf a(k) Is DBNull Then nulo = True
            Next
            Select Case nome
                Case "isnull"
                    If a.Length = 2 Then Return If(TypeOf a(1) Is DBNull, -1L, 0L)
                    Return If(TypeOf a(1) Is DBNull, a(2), a(1))
                Case "iif"
                    Return If(Verdade(a(1)), a(2), If(a.Length > 3, a(3), DBNull.Value))
                Case "date" : Return If(a.Length > 1, Moldar(a(1), "date"), TextoData(Date.Today))
                Case "now" : Return TextoData(Date.Now)
            End Select
            If nulo Then Return DBNull.Value
            Select Case nome
                Case "soma" : Return Soma(a(1), a(2))
                Case "dateadd"
                    Dim n As Object = Numero(a(2)), d As Date? = ParaData(a(3))
                    If n Is Nothing OrElse Not d.HasValue Then Return DBNull.Value
                    Return TextoData(SomaData(Unidade(a(1)), Fix(CDbl(n)), d.Value))
                Case "datediff"
                    Dim d1 As Date? = ParaData(a(2)), d2 As Date? = ParaData(a(3))
                    If Not d1.HasValue OrElse Not d2.HasValue Then Return DBNull.Value
                    Return Diferenca(Unidade(a(1)), d1.Value, d2.Value)
                Case "datepart"
                    Return Parte(Unidade(a(1)), ParaData(a(2)))
                Case "year", "month", "day"
                    Return Parte(Unidade(nome), ParaData(a(1)))
                Case "dateserial" : Return TextoData(DateSerial(CInt(Numero(a(1))), CInt(Numero(a(2))), CInt(Numero(a(3)))))
                Case "cvdate"
                    Dim d As Date? = ParaData(a(1))
                    Return If(d.HasValue, CObj(TextoData(d.Value)), DBNull.Value)
                Case "int"
                    If TypeOf a(1) Is String AndAlso LerData(CStr(a(1)), True).HasValue Then Return TextoData(LerData(CStr(a(1)), True).Value.Date)
                    Dim n As Object = Numero(a(1))
                    If n Is Nothing Then Return DBNull.Value
                    Return CLng(Math.Floor(CDbl(n)))
                Case "format"
                    Dim d As Date? = If(TypeOf a(1) Is String, LerData(CStr(a(1)), True), Nothing)
                    Dim fmt As String = If(a.Length > 2, CStr(a(2)), "")
                    Dim r As String = If(d.HasValue, Strings.Format(d.Value, fmt), Strings.Format(a(1), fmt))
                    d = LerData(r, False)   ' a date text compares with the literals, which are in the stored form
                    Return If(d.HasValue, TextoData(d.Value), r)
                Case "str" : Return Conversion.Str(Numero(a(1)))
                Case "right" : Return Strings.Right(CStr(a(1)), CInt(a(2)))
                Case "cast" : Return Moldar(a(1), CStr(a(2)))
            End Select
            Throw New NotSupportedException(nome)
        End Function

        Private Shared Function Verdade(ByVal v As Object) As Boolean
            Dim n As Object = If(TypeOf v Is DBNull, Nothing, Numero(v))
            Return n IsNot Nothing AndAlso CDbl(n) <> 0
        End Function

        Private Shared Function Soma(ByVal a As Object, ByVal b As Object) As Object
            Dim sa As Boolean = TypeOf a Is String, sb As Boolean = TypeOf b Is String
            If Not sa AndAlso Not sb Then
                If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
                Return Convert.ToDouble(a, Inv) + Convert.ToDouble(b, Inv)
            End If
            Dim da As Date? = If(sa AndAlso CStr(a).Length >= 8, LerData(CStr(a), False), Nothing)
            Dim db As Date? = If(sb AndAlso CStr(b).Length >= 8, LerData(CStr(b), False), Nothing)
            If da.HasValue AndAlso db.HasValue Then Return TextoData(Date.FromOADate(da.Value.ToOADate() + db.Value.ToOADate()))
            If Not (sa AndAlso sb) Then
                Dim d As Date? = If(sa, da, db)
                Dim outro As Object = If(sa, b, a)
                If d.HasValue Then Return TextoData(d.Value.AddDays(Convert.ToDouble(outro, Inv)))
                Dim n As Object = Numero(If(sa, a, b))
                If n IsNot Nothing Then Return Soma(If(sa, n, a), If(sb, n, b))
            End If
            Return Convert.ToString(a, Inv) & Convert.ToString(b, Inv)
        End Function

        ' Units of T-SQL and of Access, as Access letters.
        Private Shared Function Unidade(ByVal v As Object) As String
            Select Case CStr(v).Trim().ToLowerInvariant()
                Case "yyyy", "yy", "year" : Return "yyyy"
                Case "q", "qq", "quarter" : Return "q"
                Case "m", "mm", "month" : Return "m"
                Case "y", "dy", "dayofyear" : Return "y"
                Case "w", "dw", "weekday" : Return "w"
                Case "ww", "wk", "week" : Return "ww"
                Case "h", "hh", "hour" : Return "h"
                Case "n", "mi", "minute" : Return "n"
                Case "s", "ss", "second" : Return "s"
                Case Else : Return "d"
            End Select
        End Function

        Private Shared Function SomaData(ByVal u As String, ByVal n As Double, ByVal d As Date) As Date
            Select Case u
                Case "yyyy" : Return d.AddYears(CInt(n))
                Case "q" : Return d.AddMonths(CInt(n) * 3)
                Case "m" : Return d.AddMonths(CInt(n))
                Case "ww" : Return d.AddDays(n * 7)
                Case "h" : Return d.AddHours(n)
                Case "n" : Return d.AddMinutes(n)
                Case "s" : Return d.AddSeconds(n)
                Case Else : Return d.AddDays(n)
            End Select
        End Function

        ' Boundaries crossed between d1 and d2, as T-SQL and Access count them.
        Private Shared Function Diferenca(ByVal u As String, ByVal d1 As Date, ByVal d2 As Date) As Long
            Select Case u
                Case "yyyy" : Return d2.Year - d1.Year
                Case "q" : Return (d2.Year * 4 + (d2.Month - 1) \ 3) - (d1.Year * 4 + (d1.Month - 1) \ 3)
                Case "m" : Return (d2.Year * 12 + d2.Month) - (d1.Year * 12 + d1.Month)
                Case "ww" : Return CLng(Math.Floor((d2.Date - New Date(1899, 12, 31)).Days / 7.0) - Math.Floor((d1.Date - New Date(1899, 12, 31)).Days / 7.0))
                Case "h" : Return d2.Ticks \ TimeSpan.TicksPerHour - d1.Ticks \ TimeSpan.TicksPerHour
                Case "n" : Return d2.Ticks \ TimeSpan.TicksPerMinute - d1.Ticks \ TimeSpan.TicksPerMinute
                Case "s" : Return d2.Ticks \ TimeSpan.TicksPerSecond - d1.Ticks \ TimeSpan.TicksPerSecond
                Case Else : Return (d2.Date - d1.Date).Days
            End Select
        End Function

        Private Shared Function Parte(ByVal u As String, ByVal dd As Date?) As Object
            If Not dd.HasValue Then Return DBNull.Value
            Dim d As Date = dd.Value
            Select Case u
                Case "yyyy" : Return CLng(d.Year)
                Case "q" : Return CLng((d.Month - 1) \ 3 + 1)
                Case "m" : Return CLng(d.Month)
                Case "y" : Return CLng(d.DayOfYear)
                Case "w" : Return CLng(d.DayOfWeek) + 1
                Case "ww" : Return CLng(DatePart(DateInterval.WeekOfYear, d))
                Case "h" : Return CLng(d.Hour)
                Case "n" : Return CLng(d.Minute)
                Case "s" : Return CLng(d.Second)
                Case Else : Return CLng(d.Day)
            End Select
        End Function

        ' Cast(x As Date|DateTime|Time|Int|Char(n)|Float|Bit).
        Private Shared Function Moldar(ByVal v As Object, ByVal tipo As String) As Object
            Dim p As Integer = tipo.IndexOf("("c)
            If p >= 0 Then tipo = tipo.Substring(0, p)
            Select Case tipo
                Case "date", "datetime", "smalldatetime", "datetime2", "time"
                    Dim d As Date? = ParaData(v)
                    If Not d.HasValue Then Return DBNull.Value
                    If tipo = "date" Then Return TextoData(d.Value.Date)
                    If tipo = "time" Then Return TextoData(New Date(1899, 12, 30).Add(d.Value.TimeOfDay))
                    Return TextoData(d.Value)
                Case "int", "integer", "bigint", "smallint", "tinyint", "bit"
                    Dim n As Object
                    If TypeOf v Is String AndAlso LerData(CStr(v), False).HasValue Then
                        n = Math.Floor((LerData(CStr(v), False).Value - New Date(1900, 1, 1)).TotalDays + 0.5)
                    Else
                        n = Numero(v)
                    End If
                    If n Is Nothing Then Return DBNull.Value
                    If tipo = "bit" Then Return If(CDbl(n) <> 0, 1L, 0L)
                    Return CLng(Fix(CDbl(n)))
                Case "float", "real", "decimal", "numeric", "money"
                    Dim n As Object = Numero(v)
                    Return If(n Is Nothing, DBNull.Value, CObj(CDbl(n)))
                Case Else
                    Return Convert.ToString(v, Inv)
            End Select
        End Function

    End Class

    <SqliteFunction(Name:="VBF", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class FuncaoVB
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args As Object()) As Object
            Try
                Return SqlJet.Funcao(CStr(args(0)), args)
            Catch ex As Exception
                Return DBNull.Value
            End Try
        End Function
    End Class

    ' Jet text driver: "SELECT * FROM [file]" on the folder of the connection, every field as text.
    Friend NotInheritable Class TextoJet
        Friend Shared Function Ler(ByVal cx As OleDbConnection, ByVal sql As String, ByVal dt As DataTable) As Integer
            Dim m As Match = Regex.Match(sql, "from\s+(\[([^\]]+)\]|(\S+))\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException("Controlador de texto: só SELECT * FROM [ficheiro].")
            Dim nome As String = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
            Dim ficheiro As String = IO.Path.Combine(cx.PastaTexto, nome)
            If Not IO.File.Exists(ficheiro) Then Throw New IO.FileNotFoundException("Não foi possível encontrar o ficheiro '" & ficheiro & "'.", ficheiro)
            Dim props As String = cx.Valor("Extended Properties")
            Dim cabecalho As Boolean = Not Regex.IsMatch(props, "HDR\s*=\s*no", RegexOptions.IgnoreCase)
            Dim formato As String = Regex.Match(props, "FMT\s*=\s*([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            ' schema.ini in the folder, section [file], wins: Format=..., ColNameHeader=...
            For Each ini As String In IO.Directory.GetFiles(cx.PastaTexto)
                If Not String.Equals(IO.Path.GetFileName(ini), "schema.ini", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim seccao As Boolean = False
                For Each l As String In IO.File.ReadAllLines(ini)
                    l = l.Trim()
                    If l.StartsWith("[") Then
                        seccao = String.Equals(l.Trim("["c, "]"c), nome, StringComparison.OrdinalIgnoreCase)
                    ElseIf seccao AndAlso l.StartsWith("Format=", StringComparison.OrdinalIgnoreCase) Then
                        formato = l.Substring(7)
                    ElseIf seccao AndAlso l.StartsWith("ColNameHeader=", StringComparison.OrdinalIgnoreCase) Then
                        cabecalho = l.Substring(14).Trim().ToLowerInvariant() = "true"
                    End If
                Next
            Next
            Dim sep As Char = ","c
            If formato.ToLowerInvariant().StartsWith("tab") Then sep = ControlChars.Tab
            Dim p As Integer = formato.IndexOf("("c)
            If p >= 0 AndAlso p + 1 < formato.Length Then sep = formato(p + 1)

            Dim bytes As Byte() = IO.File.ReadAllBytes(ficheiro)
            Dim texto As String
            Try
                texto = New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF))
            Catch ex As DecoderFallbackException
                texto = Encoding.GetEncoding(1252).GetString(bytes)
            End Try
            Dim linhas As New List(Of List(Of String))
            For Each l As String In texto.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                If l.Trim() <> "" Then linhas.Add(Campos(l, sep))
            Next
            Dim nomes As List(Of String) = If(cabecalho AndAlso linhas.Count > 0, linhas(0), New List(Of String))
            If cabecalho AndAlso linhas.Count > 0 Then linhas.RemoveAt(0)
            Dim n As Integer = nomes.Count
            For Each l As List(Of String) In linhas
                n = Math.Max(n, l.Count)
            Next
            For k As Integer = 0 To n - 1
                Dim c As String = If(k < nomes.Count AndAlso nomes(k).Trim() <> "", nomes(k).Trim(), "F" & (k + 1))
                If Not dt.Columns.Contains(c) Then dt.Columns.Add(c, GetType(String))
            Next
            For Each l As List(Of String) In linhas
                Dim r As DataRow = dt.NewRow()
                For k As Integer = 0 To l.Count - 1
                    If l(k) <> "" Then r(k) = l(k)
                Next
                dt.Rows.Add(r)
            Next
            Return linhas.Count
        End Function

        ' One line split at sep; "..." keeps separators, "" is a quote.
        Private Shared Function Campos(ByVal l As String, ByVal sep As Char) As List(Of String)
            Dim r As New List(Of String)
            Dim atual As New StringBuilder
            Dim aspas As Boolean = False
            For i As Integer = 0 To l.Length - 1
                Dim c As Char = l(i)
                If c = """"c Then
                    If aspas AndAlso i + 1 < l.Length AndAlso l(i + 1) = """"c Then
                        atual.Append(c)
                        i += 1
                    Else
                        aspas = Not aspas
                    End If
                ElseIf c = sep AndAlso Not aspas Then
                    r.Add(atual.ToString())
                    atual.Clear()
                Else
                    atual.Append(c)
                End If
            Next
            r.Add(atual.ToString())
            Return r
        End Function
    End Class

End Namespace
