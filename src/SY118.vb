Imports System.Data.SqlClient
Imports System.Text

Public Class SY118
    Inherits DALBase

    Private sdaSY118 As SqlDataAdapter

    ''' <summary>
    ''' Fields start as an open range: empty start and a Chr(255) end, so an unfiltered query
    ''' returns every module whose ID sorts below that character.
    ''' </summary>
    Private mStrBegID As String = ""
    Private mStrEndID As String = Chr(255)
    Private mStrModuleName As String = ""

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended so IDs that merely begin with the end value stay inside the
            ' range, e.g. EndID "IN" also admits "IN01" wherever that character sorts after
            ' letters and digits.
            mStrEndID = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property ModuleName() As String
        Set(ByVal Value As String)
            mStrModuleName = Value
        End Set
    End Property

    Public Overrides Function CreateDataSet() As DataSet
        Dim ds As New dsSY118

        ' Create SELECT sql command
        Dim sb As New StringBuilder
        sb.Remove(0, sb.Length)
        sb.Append("SELECT ModuleID, ModuleName, SequenceNo FROM Modules ")
        sb.Append("WHERE ModuleID>=@BegID And ModuleID<=@EndID ")
        ' The LIKE clause is added only for a non-empty name, but the parameter is bound either
        ' way, wrapped in % so the name matches anywhere, e.g. "Stock" becomes "%Stock%".
        If mStrModuleName <> "" Then
            sb.Append("And ModuleName LIKE @ModuleName ")
        End If
        ' SequenceNo is written as a two-character VarChar (see SetCmd), so the cast makes "9"
        ' sort before "10" instead of after it.
        sb.Append("ORDER BY CAST(SequenceNo AS Int) ")

        ' Create SqlDataAdapters
        sdaSY118 = New SqlDataAdapter(sb.ToString, ConnectionString)
        With sdaSY118.SelectCommand
            .Parameters.Add("@BegID", SqlDbType.VarChar, 10)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 10)
            .Parameters.Add("@ModuleName", SqlDbType.VarChar, 32)

            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
            .Parameters("@ModuleName").Value = "%" & mStrModuleName & "%"
        End With

        ' Fill data into dataset
        sdaSY118.Fill(ds, "Modules")

        ' Must come after sdaSY118 is created, because SetSqlCommand assigns the update command
        ' onto this adapter.
        SetSqlCommand()

        Return ds
    End Function

    ''' <summary>
    ''' Attaches the only write command for Modules, so this adapter writes back modified rows. The
    ''' connection is opened and closed here, and the adapter reopens it when Update runs.
    ''' </summary>
    Protected Overrides Sub SetSqlCommand()
        Dim sb As New StringBuilder
        Dim cmd As SqlCommand
        Dim cnErp As New SqlConnection(ConnectionString)

        cnErp.Open()

        ' Update data command
        sb.Remove(0, sb.Length)
        sb.Append("UPDATE Modules SET ModuleID = @ModuleID, ModuleName = @ModuleName, SequenceNo = @SequenceNo ")
        sb.Append("WHERE (ModuleID = @Original_ModuleID) ")
        cmd = New SqlCommand(sb.ToString, cnErp)
        SetCmd(cmd)
        ' The WHERE key takes the row's original ModuleID, so a row whose ID was edited is still
        ' found: changing "IN" to "IV" sends SET ModuleID='IV' WHERE ModuleID='IN'.
        With cmd.Parameters.Add(New SqlParameter("@Original_ModuleID", SqlDbType.VarChar, 10, ParameterDirection.Input, False, 0, 0, "ModuleID", DataRowVersion.Original, Nothing))
            .SourceVersion = DataRowVersion.Original
        End With
        sdaSY118.UpdateCommand = cmd

        cnErp.Close()
    End Sub

    Private Sub SetCmd(ByRef cmd As SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@ModuleID", SqlDbType.VarChar, 10, "ModuleID"))
        cmd.Parameters.Add(New SqlParameter("@ModuleName", SqlDbType.VarChar, 30, "ModuleName"))
        cmd.Parameters.Add(New SqlParameter("@SequenceNo", SqlDbType.VarChar, 2, "SequenceNo"))
    End Sub

    Protected Overrides Sub AddDetailParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub

    Protected Overrides Sub AddMasterParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub

    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
    End Function

    ''' <summary>
    ''' Add, delete and modify all go through UpdateDataSet, where the adapter picks the command by
    ''' each row's state. Any exception becomes the error message and False.
    ''' </summary>
    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch e As Exception
            SetErrorMsg(e.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch e As Exception
            SetErrorMsg(e.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch e As Exception
            SetErrorMsg(e.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When inDS is Nothing the function ends without a return value, which yields False.
    ''' </summary>
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        If Not inDS Is Nothing Then
            Dim StrUpdateTable As String = "Modules"
            Dim err As New ErrorCatch

            Dim bFlag As Boolean = False
            Try
                ' Builds the adapter and its command on demand, rerunning the select, when Update
                ' is called before CreateDataSet.
                If sdaSY118 Is Nothing Then CreateDataSet()
                sdaSY118.Update(inDS, StrUpdateTable)
                bFlag = True

            Catch sle As SqlException
                ' Catch the Sql exception here
                SetErrorMsg(err(sle.Number, sle.Message))

            Catch e As Exception
                SetErrorMsg(e.Message)
            End Try

            Return bFlag
        End If
    End Function
End Class
