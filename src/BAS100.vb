' Loads a four-level account classification hierarchy into one typed DataSet, links each level to
' the next through data relations, and writes edits back through one data adapter per table.
' CreateDataSet must run first: it creates the four adapters and then calls SetSqlCommand to
' attach write commands to the second, third and fourth adapters. The add and modify paths push
' changes parent level first; the delete path pushes them child level first. The first-class
' adapter gets no write commands and is never updated; UpdateDataSet checks it only to see whether
' the adapters exist yet.
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.SqlClient

Partial Public Class BAS100
    Inherits DALBase

    ''' <summary>
    ''' These fields are created in CreateDataSet, get their commands in SetSqlCommand, and are
    ''' reused by every update method, so an update before CreateDataSet has nothing to work with.
    ''' </summary>
    Private sdaFirstClass As SqlDataAdapter
    Private sdaSecondClass As SqlDataAdapter
    Private sdaThirdClass As SqlDataAdapter
    Private sdaFourthClass As SqlDataAdapter

    ''' <summary>
    ''' These names serve as the DataSet table names for both Fill and Update, and they match the
    ''' database tables, so the two must stay in step.
    ''' </summary>
    Private Const FirstTableName As String = "AccFirstClass"
    Private Const SecondTableName As String = "AccSecondClass"
    Private Const ThirdTableName As String = "AccThirdClass"
    Private Const FourthTableName As String = "AccFourthClass"

    Private objUti As Utility

    Public Sub New()
        objUti = New Utility
    End Sub

    Public Overrides Function CreateDataSet() As DataSet

        Dim ds As New dsBAS100
        Dim strRelationName As String
        Dim iMasterTable As DataTable
        Dim iDetailTable As DataTable
        Dim sbSql As New StringBuilder

        With sbSql
            ' One builder is reused for all four queries, so it is cleared before each one.
            .Remove(0, sbSql.Length)

            .Append("SELECT * FROM AccFirstClass ")
            .Append("ORDER BY FirstClassID;")

            ' An adapter built from a connection string opens and closes its own connection for
            ' Fill, and it keeps this SELECT as its SelectCommand.
            sdaFirstClass = New SqlDataAdapter(sbSql.ToString, ConnectionString)
            sdaFirstClass.Fill(ds, FirstTableName)

            .Remove(0, sbSql.Length)

            .Append("SELECT * FROM AccSecondClass ")
            .Append("ORDER BY SecondClassID;")

            sdaSecondClass = New SqlDataAdapter(sbSql.ToString, ConnectionString)
            sdaSecondClass.Fill(ds, SecondTableName)

            .Remove(0, sbSql.Length)

            .Append("SELECT * FROM AccThirdClass ")
            .Append("ORDER BY ThirdClassID;")

            sdaThirdClass = New SqlDataAdapter(sbSql.ToString, ConnectionString)
            sdaThirdClass.Fill(ds, ThirdTableName)

            .Remove(0, sbSql.Length)

            .Append("SELECT * FROM AccFourthClass ")
            .Append("ORDER BY FourthClassID;")

            sdaFourthClass = New SqlDataAdapter(sbSql.ToString, ConnectionString)
            sdaFourthClass.Fill(ds, FourthTableName)

        End With


        '   First Class
        '   Second Class
        '   Third Class
        '   FourthClass

        ' First Class vs Second Class

        iMasterTable = ds.Tables(FirstTableName)
        iDetailTable = ds.Tables(SecondTableName)

        Dim KeyColumnName As String = "FirstClassID"
        strRelationName = "FirstSecondClass"

        Dim dr As DataRelation

        ' CreateDataRelation links the key column of the master table to the column of the same
        ' name in the detail table, e.g. FirstClassID in AccFirstClass to FirstClassID in
        ' AccSecondClass, under the name FirstSecondClass.
        dr = CreateDataRelation(iMasterTable, iDetailTable, KeyColumnName, strRelationName)
        ds.Relations.Add(dr)

        ' Runs the second-class query again into a table named after the master table and relation
        ' joined with a dot; Fill creates that table if the DataSet has none by that name.
        sdaSecondClass.Fill(ds, "AccFirstClass.FirstSecondClass")

        ' Second Class vs Third Class

        iMasterTable = ds.Tables(SecondTableName)
        iDetailTable = ds.Tables(ThirdTableName)

        KeyColumnName = "SecondClassID"
        strRelationName = "SecondThirdClass"

        dr = CreateDataRelation(iMasterTable, iDetailTable, KeyColumnName, strRelationName)
        ds.Relations.Add(dr)

        sdaThirdClass.Fill(ds, "AccSecondClass.SecondThirdClass")

        ' Third Class vs Fourth Class

        iMasterTable = ds.Tables(ThirdTableName)
        iDetailTable = ds.Tables(FourthTableName)

        KeyColumnName = "ThirdClassID"
        strRelationName = "ThirdFourthClass"

        dr = CreateDataRelation(iMasterTable, iDetailTable, KeyColumnName, strRelationName)
        ds.Relations.Add(dr)

        sdaFourthClass.Fill(ds, "AccThirdClass.ThirdFourthClass")

        ' This call must come after all four adapters exist, because it assigns commands to them.
        SetSqlCommand()

        Return ds

    End Function

    ''' <summary>
    ''' The same loop builds the SQL for every level from name parts, so the column names must
    ''' follow the level name plus ID, ChineseName or EnglishName pattern.
    ''' </summary>
    Protected Overrides Sub SetSqlCommand()

        Dim cmd As SqlCommand
        Dim sqlconn As SqlConnection
        Dim strPrefix() As String = {"ID", "ChineseName", "EnglishName"}
        Dim sbSql As New StringBuilder
        Dim sda As SqlDataAdapter = Nothing
        Dim MasterName() As String = {"FirstClass", "SecondClass", "ThirdClass", "FourthClass"}
        Dim iCol As Integer
        Dim strCol As String
        Dim i As Integer

        sqlconn = New SqlConnection(ConnectionString)
        sqlconn.Open()

        ' i picks both the adapter and the entry in MasterName: 1 is SecondClass, 2 is ThirdClass
        ' and 3 is FourthClass.
        For i = 1 To 3
            Select Case i
                Case 1
                    sda = sdaSecondClass
                Case 2
                    sda = sdaThirdClass
                Case 3
                    sda = sdaFourthClass
            End Select

            ' Only the fourth level gets insert and delete commands; all three levels get an
            ' update command.
            If i = 3 Then
                With sbSql
                    .Remove(0, sbSql.Length)
                    .Append("INSERT INTO Acc" & MasterName(i) & "(")

                    For iCol = 0 To 2
                        strCol = MasterName(i) & strPrefix(iCol)
                        .Append(strCol & ",")
                    Next

                    ' For i = 3 this yields INSERT INTO
                    ' AccFourthClass(FourthClassID,FourthClassChineseName,FourthClassEnglishName,ThirdClassID)
                    ' VALUES (...), so the last column is the parent key.
                    .Append(MasterName(i - 1) & strPrefix(0) & ")")
                    .Append(" VALUES (@ID, @ChineseName, @EnglishName,@MID) ")

                    cmd = New SqlCommand(sbSql.ToString, sqlconn)

                    With cmd.Parameters
                        .Add(New SqlParameter("@ID", SqlDbType.VarChar, 4, MasterName(i) & strPrefix(0)))
                        .Add(New SqlParameter("@ChineseName", SqlDbType.VarChar, 50, MasterName(i) & strPrefix(1)))
                        .Add(New SqlParameter("@EnglishName", SqlDbType.VarChar, 100, MasterName(i) & strPrefix(2)))
                        ' @MID takes its value from the row's ThirdClassID column, which links a
                        ' fourth-class row to its third-class parent.
                        .Add(New SqlParameter("@MID", SqlDbType.VarChar, 4, MasterName(i - 1) & strPrefix(0)))
                    End With

                    sda.InsertCommand = cmd

                    .Remove(0, sbSql.Length)
                    .Append("DELETE FROM Acc" & MasterName(i))
                    .Append(" Where " & MasterName(i) & strPrefix(0) & "=@ID")

                    cmd = New SqlCommand(sbSql.ToString, sqlconn)

                    With cmd.Parameters
                        .Add("@ID", SqlDbType.VarChar, 4, MasterName(i) & strPrefix(0))
                        ' Deleted rows have no current version, so the key is read from the
                        ' original version.
                        .Item("@ID").SourceVersion = DataRowVersion.Original
                    End With

                    sda.DeleteCommand = cmd
                End With
            End If

            With sbSql
                .Remove(0, sbSql.Length)
                .Append("UPDATE Acc" & MasterName(i))
                .Append(" SET " & MasterName(i) & strPrefix(1) & " = @ChineseName," & _
                        MasterName(i) & strPrefix(2) & " = @EnglishName ")
                .Append(" Where " & MasterName(i) & strPrefix(0) & "=@oldID")

                cmd = New SqlCommand(sbSql.ToString, sqlconn)

                With cmd.Parameters
                    .Add(New SqlParameter("@ChineseName", SqlDbType.VarChar, 50, MasterName(i) & strPrefix(1)))
                    .Add(New SqlParameter("@EnglishName", SqlDbType.VarChar, 100, MasterName(i) & strPrefix(2)))
                    ' @oldID sets no SourceVersion, so it takes the current ID value; ID is not in
                    ' the SET list, so an update changes only the two name columns.
                    .Add("@oldID", SqlDbType.VarChar, 4, MasterName(i) & strPrefix(0))
                End With

                sda.UpdateCommand = cmd
            End With
        Next

        ' The commands keep this connection; DataAdapter.Update opens a closed connection itself
        ' and closes it again afterwards.
        sqlconn.Close()

    End Sub
    Protected Overrides Sub AddDetailParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub

    Protected Overrides Sub AddMasterParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub

    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            ' UpdateDataSet catches its own errors and reports them as False, so this handler only
            ' sees errors it lets through.
            Return UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            ' Child levels go first here, so detail rows are deleted before the master rows their
            ' parent key points to.
            If Not inDS.Tables(FourthTableName).GetChanges() Is Nothing Then
                sdaFourthClass.Update(inDS, FourthTableName)
            End If

            If Not inDS.Tables(ThirdTableName).GetChanges() Is Nothing Then
                sdaThirdClass.Update(inDS, ThirdTableName)
            End If

            If Not inDS.Tables(SecondTableName).GetChanges() Is Nothing Then
                sdaSecondClass.Update(inDS, SecondTableName)
            End If

        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try

        Return True

    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean

        Try
            Return UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try

    End Function

    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean

        ' A null DataSet returns False without setting an error message.
        If Not inDS Is Nothing Then
            Try
                ' If the adapters do not exist yet, CreateDataSet builds them; the DataSet it
                ' returns is discarded.
                If sdaFirstClass Is Nothing Then
                    CreateDataSet()
                End If

                ' GetChanges returns Nothing when a table has no pending changes, so unchanged
                ' tables cause no database call; levels go parent first.
                If Not inDS.Tables(SecondTableName).GetChanges() Is Nothing Then
                    sdaSecondClass.Update(inDS, SecondTableName)
                End If

                If Not inDS.Tables(ThirdTableName).GetChanges() Is Nothing Then
                    sdaThirdClass.Update(inDS, ThirdTableName)
                End If

                If Not inDS.Tables(FourthTableName).GetChanges() Is Nothing Then
                    sdaFourthClass.Update(inDS, FourthTableName)
                End If

                ' Returns True even when no table had changes.
                Return True

            Catch ex As Exception
                SetErrorMsg(ex.Message)
                Return False
            End Try
        End If

        Return False

    End Function

    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        ' The check is handed to Utility under the fixed key "BAS100", and its result is returned
        ' unchanged.
        Return objUti.RunCheckDuplicate("BAS100", xValue)
    End Function

End Class
