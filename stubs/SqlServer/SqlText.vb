' Stand-in for SQL Server (a host this machine lacks): a minimal TDS server on 127.0.0.1 that hands each statement to SQLite. Not part of the program.
' This file: splitting a batch into statements, and the little T-SQL that SQLite lacks, rewritten on the way in.
Imports System.Text
Imports System.Text.RegularExpressions

Module SqlText
    ' Quoted text and bracketed names, which the rewrites leave alone.
    Private Const Quoted = "'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]"
    Private ReadOnly Splitter As New Regex(Quoted & "|--[^\n]*|/\*.*?\*/|;", RegexOptions.Singleline)
    Private ReadOnly Rules As New Regex(
        "(?<identity>\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY)" &
        "|(?<text>(?<type>\bN?(VAR)?CHAR)\s*\(\s*(\d+|(?<max>MAX))\s*\))" &
        "|\bIDENT_CURRENT\s*\(\s*(?<table>'(?:[^']|'')*'|@\w+)\s*\)" &
        "|(?<now>\bGETDATE\s*\(\s*\))" &
        "|(?<file>\b\w+\.(csv|txt)\b)" &
        "|" & Quoted, RegexOptions.IgnoreCase)
    Private ReadOnly SetStatement As New Regex("^\s*SET\b", RegexOptions.IgnoreCase)
    Private ReadOnly CreateTable As New Regex("^\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase)
    Private ReadOnly Change As New Regex("^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase)

    ' The statements of a batch: split on ';' outside quotes and brackets, comments dropped, empty ones skipped.
    Function Split(batch As String) As List(Of String)
        Dim statements As New List(Of String), current As New StringBuilder, last = 0
        Dim text = batch & vbLf & ";"
        For Each m As Match In Splitter.Matches(text)
            current.Append(text, last, m.Index - last)
            last = m.Index + m.Length
            If m.Value = ";" Then
                If current.ToString().Trim() <> "" Then statements.Add(current.ToString().Trim())
                current.Clear()
            ElseIf m.Value.StartsWith("--") OrElse m.Value.StartsWith("/*") Then
                current.Append(" "c)
            Else
                current.Append(m.Value)
            End If
        Next
        Return statements
    End Function

    ' SET statements (SET IDENTITY_INSERT, SET TEXTSIZE, SET ANSI_..., ...) are taken and ignored.
    Function IsSet(statement As String) As Boolean
        Return SetStatement.IsMatch(statement)
    End Function

    ' The TDS command code a DONE token reports for an INSERT (&HC3), DELETE (&HC4) or UPDATE (&HC5), else 0.
    Function ChangeCommand(statement As String) As UShort
        Dim m = Change.Match(statement)
        If Not m.Success Then Return 0
        Return CUShort(Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, m.Groups(1).Value.ToUpperInvariant()) + &HC3)
    End Function

    ' T-SQL to SQLite: INT IDENTITY(1,1) PRIMARY KEY becomes INTEGER PRIMARY KEY AUTOINCREMENT; text
    ' column types of CREATE TABLE get COLLATE NOCASE, (MAX) dropped; IDENT_CURRENT(t) reads sqlite_sequence; GETDATE()
    ' becomes CURRENT_TIMESTAMP; an unbracketed file name (DEATH.txt) is bracketed.
    Function Translate(statement As String) As String
        Dim create = CreateTable.IsMatch(statement)
        Return Rules.Replace(statement,
            Function(m)
                If m.Groups("identity").Success Then Return "INTEGER PRIMARY KEY AUTOINCREMENT"
                If m.Groups("text").Success Then
                    Dim type = If(m.Groups("max").Success, m.Groups("type").Value, m.Value)   ' SQLite takes no (MAX)
                    Return If(create, type & " COLLATE NOCASE", type)
                End If
                If m.Groups("table").Success Then Return "(SELECT seq FROM sqlite_sequence WHERE name = " & m.Groups("table").Value & " COLLATE NOCASE)"
                If m.Groups("now").Success Then Return "CURRENT_TIMESTAMP"
                If m.Groups("file").Success Then Return "[" & m.Value & "]"
                Return m.Value
            End Function)
    End Function
End Module
