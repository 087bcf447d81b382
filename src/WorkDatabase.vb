Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' The host's work database, reached through the global Database. The host's Access database has no
''' engine on this machine, so the file at ConnectionPath is a SQLite database. Its tables are created
''' where they are missing when the file is opened, so a new path works.
''' </summary>
Public Class WorkDatabase
    Private msConnectionPath As String = ""
    Private mConnection As SqliteConnection
    Private msTable As String = ""
    Private ReadOnly mColumns As New List(Of String)
    Private ReadOnly mValues As New List(Of Object)

    Public Property ConnectionPath() As String
        Get
            Return msConnectionPath
        End Get
        Set(ByVal value As String)
            If value = msConnectionPath Then Exit Property
            If mConnection IsNot Nothing Then mConnection.Dispose()
            mConnection = Nothing
            msConnectionPath = value
        End Set
    End Property

    ''' <summary>Starts a new row for table; AddData fills it and AddUpdate inserts it.</summary>
    Public Sub AddNew(ByVal sTable As String)
        msTable = sTable
        mColumns.Clear()
        mValues.Clear()
    End Sub

    Public Sub AddData(ByVal sColumn As String, ByVal vValue As Object)
        If TypeOf vValue Is [Enum] Then vValue = Convert.ToInt32(vValue)
        ' A numeric column takes the number a text stands for, NULL for a text that is none.
        If TypeOf vValue Is String AndAlso IsNumericColumn(Array.IndexOf(gsColName, sColumn)) Then vValue = If(IsNumeric(vValue), CObj(CDbl(vValue)), Nothing)
        mColumns.Add(sColumn)
        mValues.Add(If(vValue, DBNull.Value))
    End Sub

    ''' <summary>Inserts the row built by AddNew and AddData, its values as parameters.</summary>
    Public Sub AddUpdate()
        Dim sNames(mColumns.Count - 1) As String
        For n As Integer = 0 To mColumns.Count - 1
            sNames(n) = "@p" & n
        Next
        Execute("INSERT INTO [" & msTable & "] ([" & String.Join("], [", mColumns) & "]) VALUES (" & String.Join(", ", sNames) & ")", mValues.ToArray())
    End Sub

    ''' <summary>Runs sql; the Access form "DELETE * FROM" is read as "DELETE FROM".</summary>
    Public Sub Execute(ByVal sql As String, ByVal ParamArray vValues() As Object)
        sql = Regex.Replace(sql, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
        Using cmd As SqliteCommand = Command(sql, vValues)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The first value that sql selects as a number, 0 for none or NULL.</summary>
    Public Function ExecuteScalarNum(ByVal sql As String) As Double
        Using cmd As SqliteCommand = Command(sql)
            Return ThatsNullNum(cmd.ExecuteScalar())
        End Using
    End Function

    Public Function DataTable(ByVal sql As String) As Data.DataTable
        Dim dt As New Data.DataTable
        Using adapter As New SqliteDataAdapter(Command(sql))
            adapter.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>A command on the open connection, whose values are bound to @p0, @p1 and so on.</summary>
    Private Function Command(ByVal sql As String, ByVal ParamArray vValues() As Object) As SqliteCommand
        If mConnection Is Nothing Then
            mConnection = New SqliteConnection("Data Source=" & msConnectionPath & ";Version=3;")
            mConnection.Open()
            CreateTables()
        End If
        Dim cmd As SqliteCommand = mConnection.CreateCommand()
        cmd.CommandText = sql
        For n As Integer = 0 To UBound(vValues)
            cmd.Parameters.AddWithValue("@p" & n, vValues(n))
        Next
        Return cmd
    End Function

    Private Sub CreateTables()
        Dim sColumns As String = ""
        Call InitColName()
        For l As Integer = genumCol.eMusi To genumCol.eLast
            sColumns = sColumns & ", " & gsColName(l) & If(IsNumericColumn(l), " REAL", " TEXT")
        Next
        Using cmd As SqliteCommand = mConnection.CreateCommand()
            cmd.CommandText = "CREATE TABLE IF NOT EXISTS PdfStreamHead (ReportId INTEGER, ReportNo INTEGER, LineNo INTEGER, PageNo INTEGER, BodyDelimiter INTEGER" & sColumns & ");" & _
                              "CREATE TABLE IF NOT EXISTS PdfStreamTj (ReportId INTEGER, ReportNo INTEGER, LineNo INTEGER, PageNo INTEGER);"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The value columns that hold numbers: 18, 19 and 27 (the quantity) to 34 (the code's report).</summary>
    Private Function IsNumericColumn(ByVal l As Integer) As Boolean
        Return l = 18 OrElse l = 19 OrElse (l >= 27 AndAlso l <= 34)
    End Function
End Class
