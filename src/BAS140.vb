' Reads customer rows for a range of customer IDs, narrowed by optional delivery-date bounds, an
' exact invoice number and partial matches on attribute name, phones and address. It joins three
' account-item lookups for display names and fills a typed dataset. The same adapter then gets
' insert, delete and update commands, so edited rows can be written back through UpdateDataSet. If
' no select has run yet, UpdateDataSet runs CreateDataSet first to build those commands. The class
' also proposes the next customer ID from the largest existing one with a given prefix, and checks
' whether an ID or invoice number is free through stored procedures.
Imports System.Text
Imports System.Data.SqlClient
Public Class BAS140
    Inherits DALBase

    ''' <summary>
    ''' One adapter is shared by the select in CreateDataSet and the write commands built in
    ''' SetSqlCommand, so UpdateDataSet works only after CreateDataSet has set it.
    ''' </summary>
    Private sdaBAS140 As SqlDataAdapter
#Region " Local variables "
    Private mStrBegID As String = ""
    ''' <summary>
    ''' With the empty BegID and this default, an unset range keeps every ID that sorts below this
    ''' character.
    ''' </summary>
    Private mStrEndID As String = Chr(255)
    Private mStrUnifyNo As String = ""
    Private mStrCustomerAttribName As String = ""
    Private mStrCustomerAddress As String = ""
    Private mStrContactPhone1 As String = ""
    Private mStrContactPhone2 As String = ""
    Private mStrBegDelDate As String = ""
    Private mStrEndDelDate As String = ""
    ''' <summary>
    ''' Used by CheckDuplicate; AddCustomerID declares its own local Utility instead.
    ''' </summary>
    Private objUti As New Utility
#End Region
    WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property
    WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' The trailing character lets IDs that start with the given end value pass the <= test
            ' when that character sorts after them; for example, end "A1" still keeps "A1005".
            mStrEndID = Value + Chr(255)
        End Set
    End Property
    WriteOnly Property UnifyNo() As String
        Set(ByVal Value As String)
            mStrUnifyNo = Value
        End Set
    End Property
    WriteOnly Property ContactPhone1() As String
        Set(ByVal Value As String)
            mStrContactPhone1 = Value
        End Set
    End Property
    WriteOnly Property ContactPhone2() As String
        Set(ByVal Value As String)
            mStrContactPhone2 = Value
        End Set
    End Property
    WriteOnly Property BegDelDate() As String
        Set(ByVal Value As String)
            mStrBegDelDate = Value
        End Set
    End Property
    WriteOnly Property EndDelDate() As String
        Set(ByVal Value As String)
            mStrEndDelDate = Value
        End Set
    End Property
    '' CUT 970821
    WriteOnly Property Name1() As String
        Set(ByVal Value As String)
            ' Fills the attribute-name filter, which CreateDataSet applies as a LIKE match on
            ' CustomerAttribName.
            mStrCustomerAttribName = Value
        End Set
    End Property
    WriteOnly Property CustomerAddress() As String
        Set(ByVal Value As String)
            mStrCustomerAddress = Value
        End Set
    End Property
    '' END 970821
    Public Overrides Function CreateDataSet() As DataSet
        Dim dsBAS140 As New dsBAS140
        Dim strBuf As New StringBuilder

        strBuf.Remove(0, strBuf.Length)
        ' CONVERT style 111 returns LastDeliveryDate as yyyy/mm/dd text rather than a date. The
        ' aliases a, b and c give three separate lookups of AccItem, and the LEFT joins keep
        ' customers whose item IDs match nothing, with null names.
        strBuf.Append("SELECT CustomerID, CustomerAttribName, CustomerName, InvoiceNo, Owner, RocID, ContactMan1," & _
            " ContactMan2, ContactPhone1, ContactPhone2, Fax, Customer.SalesManID, CustomerAddress," & _
            " DeliveryAddress, InvoiceAddress, PayDays, CreditLine, CreditBalance,CONVERT (varchar,Customer.LastDeliveryDate,111) AS LastDeliveryDate, Advance, Customer. Notes,")
        strBuf.Append("ARItemID,a.ItemChineseName ARItemName,BLItemID,b.ItemChineseName BLItemName,PRItemID,c.ItemChineseName PRItemName")
        strBuf.Append(" FROM Customer ")
        strBuf.Append("LEFT  OUTER JOIN AccItem a ON Customer.ARItemID = a.ItemID ")
        strBuf.Append("LEFT  OUTER JOIN AccItem b ON Customer.BLItemID = b.ItemID ")
        strBuf.Append("LEFT  OUTER JOIN AccItem c ON Customer.PRItemID = c.ItemID ")
        ' The ID range is always applied, so the defaults for BegID and EndID decide what an
        ' unfiltered query returns.
        strBuf.Append("WHERE CustomerID>=@BegID And CustomerID<=@EndID ")
        ' Each optional clause is added only when its filter is non-empty, so empty filters do not
        ' narrow the result.
        If mStrBegDelDate <> "" Then
            strBuf.Append("AND LastDeliveryDate>=@BegDelDate ")
        End If
        If mStrEndDelDate <> "" Then
            strBuf.Append("AND LastDeliveryDate <=@EndDelDate ")
        End If
        If mStrUnifyNo <> "" Then
            strBuf.Append("AND InvoiceNo = @UnifyNo ")
        End If
        If mStrCustomerAttribName <> "" Then
            strBuf.Append("AND CustomerAttribName LIKE @CustomerAttribName ")
        End If
        If mStrContactPhone1 <> "" Then
            strBuf.Append("AND ContactPhone1 LIKE @ContactPhone1 ")
        End If
        If mStrContactPhone2 <> "" Then
            strBuf.Append("AND ContactPhone2 LIKE @ContactPhone2 ")
        End If
        If mStrCustomerAddress <> "" Then
            strBuf.Append("AND CustomerAddress LIKE @CustomerAddress ")
        End If
        strBuf.Append("ORDER BY CustomerID;")
        sdaBAS140 = New SqlDataAdapter(strBuf.ToString(), ConnectionString)
        With sdaBAS140.SelectCommand
            ' All nine parameters are declared whatever clauses were added; any that the final SQL
            ' does not reference are simply unused.
            .Parameters.Add("@BegID", SqlDbType.VarChar, 8)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 8)
            .Parameters.Add("@UnifyNo", SqlDbType.VarChar, 8)
            .Parameters.Add("@CustomerAttribName", SqlDbType.NVarChar, 12)
            .Parameters.Add("@ContactPhone1", SqlDbType.VarChar, 22)
            .Parameters.Add("@ContactPhone2", SqlDbType.VarChar, 22)
            .Parameters.Add("@CustomerAddress", SqlDbType.VarChar, 52)
            .Parameters.Add("@BegDelDate", SqlDbType.DateTime, 10)
            .Parameters.Add("@EndDelDate", SqlDbType.DateTime, 10)
            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
            .Parameters("@UnifyNo").Value = mStrUnifyNo
            ' Wrapping the value in % makes it a substring match; for example, "Tai" becomes
            ' "%Tai%" and matches the text anywhere in the column.
            .Parameters("@CustomerAttribName").Value = "%" + mStrCustomerAttribName + "%"
            .Parameters("@ContactPhone1").Value = "%" + mStrContactPhone1 + "%"
            .Parameters("@ContactPhone2").Value = "%" + mStrContactPhone2 + "%"
            .Parameters("@CustomerAddress").Value = "%" + mStrCustomerAddress + "%"
            ' An empty date filter sends DBNull, but its clause was already left out above, so the
            ' null is never compared.
            .Parameters("@BegDelDate").Value = IIf(mStrBegDelDate = "", DBNull.Value, mStrBegDelDate)
            .Parameters("@EndDelDate").Value = IIf(mStrEndDelDate = "", DBNull.Value, mStrEndDelDate)
        End With
        ' The fill must come before SetSqlCommand, because SetSqlCommand attaches its commands to
        ' the adapter created just above.
        sdaBAS140.Fill(dsBAS140, "Customer")
        SetSqlCommand()
        Return dsBAS140
    End Function
    ''' <summary>
    ''' Builds the adapter's insert, delete and update commands on one connection and closes it
    ''' afterwards. When Update later finds that connection closed, the adapter opens and closes it
    ''' around each batch.
    ''' </summary>
    Protected Overrides Sub SetSqlCommand()
        Dim cmd As SqlCommand
        Dim objConnection As New SqlConnection(ConnectionString)
        Dim prm As SqlParameter
        Dim strBuf As New StringBuilder
        objConnection.Open()
        '' Insert command parameters
        strBuf.Remove(0, strBuf.Length)
        strBuf.Append("INSERT INTO Customer(CustomerID, CustomerAttribName," & _
            " CustomerName, InvoiceNo, Owner, RocID, ContactMan1, ContactMan2, ContactPhone1," & _
            " ContactPhone2, Fax, SalesManID, CustomerAddress, DeliveryAddress, InvoiceAddress," & _
            " PayDays, CreditLine, CreditBalance, LastDeliveryDate, Advance,Notes,ARItemID,BLItemID,PRItemID) ")
        strBuf.Append("VALUES (@CustomerID, @CustomerAttribName," & _
            " @CustomerName, @InvoiceNo, @Owner, @RocID, @ContactMan1, @ContactMan2, @ContactPhone1," & _
            " @ContactPhone2, @Fax, @SalesManID, @CustomerAddress, @DeliveryAddress, @InvoiceAddress," & _
            " @PayDays, @CreditLine, @CreditBalance, @LastDeliveryDate, @Advance,@Notes,@ARItemID,@BLItemID,@PRItemID )")
        cmd = New SqlCommand(strBuf.ToString, objConnection)
        SetCmd(cmd)
        ' Insert values come from the rows' current versions through the column mappings set by
        ' SetCmd.
        sdaBAS140.InsertCommand = cmd
        '' Delete command parameters
        strBuf.Remove(0, strBuf.Length)
        cmd = New SqlCommand("DELETE FROM Customer WHERE CustomerID = @CustomerID", objConnection)
        ' Deletion matches on the original CustomerID, so a row whose ID was edited before it was
        ' deleted still finds its stored record.
        prm = cmd.Parameters.Add("@CustomerID", SqlDbType.VarChar, 8, "CustomerID")
        prm.SourceVersion = DataRowVersion.Original
        sdaBAS140.DeleteCommand = cmd
        '' Modify command parameters
        strBuf.Append("UPDATE Customer SET CustomerID = @CustomerID, CustomerAttribName = @CustomerAttribName," & _
            " CustomerName = @CustomerName, InvoiceNo = @InvoiceNo, Owner = @Owner," & _
            " RocID = @RocID, ContactMan1 = @ContactMan1, ContactMan2 = @ContactMan2," & _
            " ContactPhone1 = @ContactPhone1, ContactPhone2 = @ContactPhone2, Fax = @Fax," & _
            " SalesManID = @SalesManID, CustomerAddress = @CustomerAddress, DeliveryAddress = @DeliveryAddress," & _
            " InvoiceAddress = @InvoiceAddress, PayDays = @PayDays, CreditLine = @CreditLine, CreditBalance = @CreditBalance, LastDeliveryDate = @LastDeliveryDate, Advance = @Advance,Notes = @Notes,ARItemID=@ARItemID,BLItemID=@BLItemID,PRItemID=@PRItemID ")
        strBuf.Append("WHERE (CustomerID = @OldCustomerID)")
        cmd = New SqlCommand(strBuf.ToString, objConnection)
        SetCmd(cmd)
        ' @CustomerID carries the current value and @OldCustomerID the original one, so the key
        ' itself can change. For example, editing C001 to C002 runs SET CustomerID='C002' WHERE
        ' CustomerID='C001'.
        cmd.Parameters.Add(New SqlParameter("@OldCustomerID", SqlDbType.VarChar, 8, ParameterDirection.Input, False, _
            0, 0, "CustomerID", DataRowVersion.Original, Nothing))
        prm.SourceVersion = DataRowVersion.Original
        sdaBAS140.UpdateCommand = cmd

        objConnection.Close()
    End Sub
    ''' <summary>
    ''' Adds one parameter per writable column, each mapped to its DataTable column and reading the
    ''' current row version. Both the insert and update commands use it, so a column added to either
    ''' statement needs a parameter here.
    ''' </summary>
    Private Sub SetCmd(ByRef cmd As SqlCommand)
        With cmd.Parameters
            .Add(New SqlParameter("@CustomerID", SqlDbType.VarChar, 8, "CustomerID"))
            .Add(New SqlParameter("@CustomerAttribName", SqlDbType.NVarChar, 10, "CustomerAttribName"))
            .Add(New SqlParameter("@CustomerName", SqlDbType.NVarChar, 60, "CustomerName"))
            .Add(New SqlParameter("@InvoiceNo", SqlDbType.VarChar, 8, "InvoiceNo"))
            .Add(New SqlParameter("@Owner", SqlDbType.VarChar, 8, "Owner"))
            .Add(New SqlParameter("@RocID", SqlDbType.VarChar, 10, "RocID"))
            .Add(New SqlParameter("@ContactMan1", SqlDbType.VarChar, 10, "ContactMan1"))
            .Add(New SqlParameter("@ContactMan2", SqlDbType.VarChar, 10, "ContactMan2"))
            .Add(New SqlParameter("@ContactPhone1", SqlDbType.VarChar, 20, "ContactPhone1"))
            .Add(New SqlParameter("@ContactPhone2", SqlDbType.VarChar, 20, "ContactPhone2"))
            .Add(New SqlParameter("@Fax", SqlDbType.VarChar, 20, "Fax"))
            .Add(New SqlParameter("@SalesManID", SqlDbType.VarChar, 4, "SalesManID"))
            .Add(New SqlParameter("@CustomerAddress", SqlDbType.VarChar, 50, "CustomerAddress"))
            .Add(New SqlParameter("@DeliveryAddress", SqlDbType.VarChar, 50, "DeliveryAddress"))
            .Add(New SqlParameter("@InvoiceAddress", SqlDbType.VarChar, 50, "InvoiceAddress"))
            ' Precision 3 with scale 0 allows whole numbers up to 999; the money columns below
            ' allow twelve-digit whole numbers.
            .Add(New SqlParameter("@PayDays", SqlDbType.Decimal, 5, ParameterDirection.Input, False, 3, 0, "PayDays", DataRowVersion.Current, Nothing))
            .Add(New SqlParameter("@CreditLine", SqlDbType.Decimal, 9, ParameterDirection.Input, False, 12, 0, "CreditLine", DataRowVersion.Current, Nothing))
            .Add(New SqlParameter("@CreditBalance", SqlDbType.Decimal, 9, ParameterDirection.Input, False, 12, 0, "CreditBalance", DataRowVersion.Current, Nothing))
            .Add(New SqlParameter("@LastDeliveryDate", SqlDbType.DateTime, 8, "LastDeliveryDate"))
            .Add(New SqlParameter("@Advance", SqlDbType.Decimal, 9, ParameterDirection.Input, False, 12, 0, "Advance", DataRowVersion.Current, Nothing))
            .Add(New SqlParameter("@Notes", SqlDbType.VarChar, 100, "Notes"))
            .Add(New SqlParameter("@ARItemID", SqlDbType.VarChar, 12, "ARItemID"))
            .Add(New SqlParameter("@BLItemID", SqlDbType.VarChar, 12, "BLItemID"))
            .Add(New SqlParameter("@PRItemID", SqlDbType.VarChar, 12, "PRItemID"))

        End With
    End Sub

    Protected Overrides Sub AddDetailParameters(ByVal cmd As SqlCommand)

    End Sub

    Protected Overrides Sub AddMasterParameters(ByVal cmd As SqlCommand)
    End Sub
    Public Function AddCustomerID(ByVal strCriterial As String) As String
        Dim objConnection As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim objUti As New Utility
        Dim strBuf As New StringBuilder, rdr As SqlDataReader, strID As String = ""
        ' Add Find data main table select command
        strBuf.Remove(0, strBuf.Length)
        strBuf.Append("SELECT MAX(CustomerID) AS MaxID  From Customer  ")
        ' Trimming comes before the length is taken, so surrounding spaces neither enlarge the
        ' LEFT width nor fail the comparison.
        strCriterial = strCriterial.Trim()
        If strCriterial <> "" Then
            strBuf.Append("WHERE LEFT(CustomerID," & _
            strCriterial.Length.ToString & ")=@Criterial")
        End If
        Try
            objConnection.Open()
            cmd = New SqlCommand(strBuf.ToString, objConnection)
            ' The parameter is added even when no WHERE clause uses it; it is ignored in that
            ' case.
            cmd.Parameters.AddWithValue("@Criterial", strCriterial)
            ' CloseConnection makes closing the reader also close the connection; the Finally
            ' block closes it again on failure paths.
            rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            ' MAX returns one row holding NULL when nothing matches, so this test leaves strID
            ' empty, and the fallback below then supplies the ID.
            If rdr.Read AndAlso Not (TypeOf rdr("MaxID") Is DBNull) Then
                strID = CStr(rdr("MaxID")).Trim()
                strID = objUti.AutoIncreseNo(strID)
            End If
            rdr.Close()
        Catch Exp As SqlException
            ' Errors are only recorded and not rethrown, so a failed query also reaches the
            ' fallback and yields "0001" or the padded prefix.
            SetErrorMsg(Exp.Message, Exp.Number)
        Catch Exp As Exception
            SetErrorMsg(Exp.Message)
        Finally
            objConnection.Close()
        End Try
        '971009
        If strID = "" Then
            ' With no prefix and no existing IDs, the first ID is "0001"; with a prefix, the
            ' prefix is passed to FullString with width 8.
            If strCriterial = "" Then
                strID = "0001"
            Else
                strID = strCriterial
                strID = objUti.FullString(strID, 8) '補0 
            End If
        End If
        '971009
        Return strID
    End Function
    ''' <summary>
    ''' Returns True when the stored procedure's scalar is 0, and also when it returns no row,
    ''' because CInt of Nothing is 0. The connection opens outside the Try block, so an open failure
    ''' propagates without cleanup; errors during execution propagate after Finally closes the
    ''' connection.
    ''' </summary>
    Public Function CheckCustomerID(ByVal CurrentID As String) As Boolean
        Dim objConnection As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_INVCheckCustomerID", objConnection)

        objConnection.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@CustomerID", SqlDbType.VarChar, 8)
        cmd.Parameters("@CustomerID").Value = CurrentID
        Try
            CheckCustomerID = (CInt(cmd.ExecuteScalar) = 0)
        Finally
            objConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works the same way as CheckCustomerID, with the invoice number as the parameter: a count of
    ''' 0, or no row, means the number is free.
    ''' </summary>
    Public Function CheckCustomerUnifyNo(ByVal CurrentUnifyNo As String) As Boolean
        Dim objConnection As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_INVCheckCustomerUnifyNo", objConnection)

        objConnection.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@UnifyNo", SqlDbType.VarChar, 8)
        cmd.Parameters("@UnifyNo").Value = CurrentUnifyNo
        Try
            CheckCustomerUnifyNo = (CInt(cmd.ExecuteScalar) = 0)
        Finally
            objConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Add, delete and modify all go through UpdateDataSet, because the adapter picks insert,
    ''' delete or update per row from its RowState.
    ''' </summary>
    Protected Overloads Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch Exp As Exception
            SetErrorMsg(Exp.Message)
            Return False
        End Try
    End Function
    Protected Overloads Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch Exp As Exception
            SetErrorMsg(Exp.Message)
            Return False
        End Try
    End Function
    Protected Overloads Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch Exp As Exception
            SetErrorMsg(Exp.Message)
            Return False
        End Try
    End Function
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        Dim tableName As String = "Customer"

        ' A null dataset leaves the function with the default result, False, and records no error
        ' message.
        If inDS Is Nothing Then Exit Function
        Dim blnRet As Boolean = False

        Try
            ' When no select has run on this instance, CreateDataSet runs the query with the
            ' current filters, only so that the adapter and its write commands exist.
            If sdaBAS140 Is Nothing Then CreateDataSet()
            ' Only rows in the dataset's "Customer" table are sent, each row with the command that
            ' matches its RowState.
            sdaBAS140.Update(inDS, tableName)
            blnRet = True
        Catch e As SqlException
            SetErrorMsg(e.Message, e.Number)
        Catch e As Exception
            SetErrorMsg(e.Message)
        End Try

        Return blnRet
    End Function
    ''' <summary>
    ''' The duplicate check is left to Utility, which is given the "Customer" table name and the
    ''' value to look up.
    ''' </summary>
    Overloads Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        Return objUti.RunCheckDuplicate("Customer", xValue)
    End Function
End Class
