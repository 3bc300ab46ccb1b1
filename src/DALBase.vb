' Base for data-access classes: subclasses supply the SQL commands and the per-operation Run
' methods, and UpdateData drives them in a fixed order over a DataSet's pending changes. Errors
' gather as text in _MessageList through SetErrorMsg and are read back, optionally cleared, with
' GetMessage. Inheriting MarshalByRefObject lets callers in another application domain use an
' instance through a proxy.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports QBOSSIDAL

Public MustInherit Class DALBase
    Inherits MarshalByRefObject
    Implements IDAL

    Private _MessageList As StringBuilder
    Private objDataobject As DataObject

    Public Sub New()

        ' Supplies ConnectionString, so subclasses get the server rewriting DataObject applies.
        objDataobject = New DataObject

        _MessageList = New StringBuilder(10)
    End Sub


    Public ReadOnly Property ConnectionString() As String
        Get
            Return objDataobject.ConnectionString
        End Get
    End Property

    Public MustOverride Function CreateDataSet() As DataSet Implements IDAL.CreateDataSet
    Protected MustOverride Function RunDeleteData(ByRef inDS As DataSet) As Boolean
    Protected MustOverride Function RunAddData(ByRef inDS As DataSet) As Boolean

    Protected MustOverride Function RunModifyData(ByRef inDS As DataSet) As Boolean
    Protected MustOverride Function UpdateDataSet(ByRef inDS As DataSet) As Boolean

    Protected MustOverride Sub SetSqlCommand()
    Protected MustOverride Sub AddMasterParameters(ByVal cmd As SqlCommand)
    Protected MustOverride Sub AddDetailParameters(ByVal cmd As SqlCommand)


    Public MustOverride Function CheckDuplicate(ByVal xValue As String) As Boolean Implements IDAL.CheckDuplicate

    Protected Sub SetErrorMsg(ByVal messageText As String)
        _MessageList.Append(messageText)
    End Sub

    ''' <summary>
    ''' ErrorCatch chooses by the number: 547 and 515 turn the text into a message naming the table
    ''' or field, 2627 gives a fixed duplicate-key message, and any other number keeps the text
    ''' unchanged.
    ''' </summary>
    Protected Sub SetErrorMsg(ByVal messageText As String, ByVal messageNo As Integer)
        Dim MsgObj As New ErrorCatch

        '查詢ErrNumber=MsgNumber的資料加入_MessageList以備查詢
        _MessageList.Append(MsgObj.ShowErrorMsgBox(messageNo, messageText))


    End Sub

    ''' <summary>
    ''' Runs deletes, then additions, then modifications, each only if rows in that state are
    ''' pending; an empty changeset returns True. AcceptChanges and RejectChanges act on the whole
    ''' dataset, so after either one the later phases see only what is still pending. A False result
    ''' leaves the changes pending and counts as a failure.
    ''' </summary>
    Public Function UpdateData(ByVal CurrDataSet As DataSet) As Boolean Implements IDAL.UpdateData

        Dim intErrorCount As Integer = 0

        If CurrDataSet.HasChanges(DataRowState.Deleted) Then
            Try
                If RunDeleteData(CurrDataSet) Then
                    CurrDataSet.AcceptChanges()
                Else
                    intErrorCount = intErrorCount + 1
                End If
            Catch ex As SystemException
                intErrorCount = intErrorCount + 1
                CurrDataSet.RejectChanges()
                SetErrorMsg("刪除資料發生錯誤:" & ex.Message)
            End Try
        End If
        If CurrDataSet.HasChanges(DataRowState.Added) Then
            Try
                If RunAddData(CurrDataSet) Then
                    CurrDataSet.AcceptChanges()
                Else
                    intErrorCount = intErrorCount + 1
                End If
            Catch ex As SystemException
                intErrorCount = intErrorCount + 1
                CurrDataSet.RejectChanges()
                SetErrorMsg("新增資料發生錯誤:" & ex.Message)
            End Try
        End If
        If CurrDataSet.HasChanges(DataRowState.Modified) Then
            Try
                If RunModifyData(CurrDataSet) Then
                    CurrDataSet.AcceptChanges()
                Else
                    intErrorCount = intErrorCount + 1
                End If
            Catch ex As SystemException
                intErrorCount = intErrorCount + 1
                CurrDataSet.RejectChanges()
                SetErrorMsg("修改資料發生錯誤:" & ex.Message)
            End Try

        End If
        If intErrorCount = 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Both tables need a column named PKName. The constraint goes on the detail table.
    ''' AcceptRejectRule.None stops AcceptChanges and RejectChanges on master rows from cascading to
    ''' detail rows, while deletes and key updates still cascade.
    ''' </summary>
    Public Function CreateDataRelation(ByVal MasterTable As DataTable, _
                        ByVal DetailTable As DataTable, ByVal PKName As String, _
                        ByVal RelationName As String) As DataRelation

        Dim MasterPK As DataColumn = MasterTable.Columns(PKName)
        Dim DetailPK As DataColumn = DetailTable.Columns(PKName)

        Dim objConstraint As ForeignKeyConstraint = _
              New ForeignKeyConstraint(RelationName, _
                   New DataColumn() {MasterPK}, _
                   New DataColumn() {DetailPK})


        DetailTable.Constraints.Add(objConstraint)
        '設定更新資料行為
        objConstraint.AcceptRejectRule = AcceptRejectRule.None
        objConstraint.DeleteRule = Rule.Cascade    '當主檔刪除時，子檔資料全部刪除(預設)
        objConstraint.UpdateRule = Rule.Cascade    '當主檔更新時，子檔資料全部更改(預設)

        ' createConstraints is False because the constraint was added above; the relation is
        ' returned unattached, so the caller must add it to the DataSet's Relations.
        Return New DataRelation(RelationName, _
                   New DataColumn() {MasterPK}, _
                   New DataColumn() {DetailPK}, _
                   False)

    End Function

    Public Function GetMessage(ByVal reset As Boolean) As String Implements IDAL.GetMessage

        Dim Msg As String

        ' Messages are appended with no separator, so several errors come back run together.
        Msg = _MessageList.ToString

        If reset Then
            _MessageList.Remove(0, _MessageList.Length)
        End If

        Return Msg
    End Function

End Class
