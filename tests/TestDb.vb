Imports System.Configuration
Imports System.Reflection
Imports System.Windows.Forms

' Test fixtures: rows the tests make, and closing the message boxes the library shows.
Public Module TestDb

    Public ReadOnly Property ConnectionString As String
        Get
            Return ConfigurationManager.AppSettings("ConnectSQLString")
        End Get
    End Property

    Private Function Command(ByVal connection As SqlConnection, ByVal sql As String, ByVal values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, connection)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>Runs text with parameters @p0, @p1 … and returns the rows it changed.</summary>
    Public Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Return Command(connection, sql, values).ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Return Command(connection, sql, values).ExecuteScalar()
        End Using
    End Function

    Public Function Table(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Using connection As New SqlConnection(ConnectionString)
            Dim result As New DataTable
            Call New SqlDataAdapter(Command(connection, sql, values)).Fill(result)
            Return result
        End Using
    End Function

    ''' <summary>Adds a row to t from pairs of column name and value.</summary>
    Public Function AddRow(ByVal t As DataTable, ByVal ParamArray pairs() As Object) As DataRow
        Dim r As DataRow = t.NewRow()
        For i As Integer = 0 To pairs.Length - 2 Step 2
            r(CStr(pairs(i))) = pairs(i + 1)
        Next
        t.Rows.Add(r)
        Return r
    End Function

    ''' <summary>
    ''' Runs action while a timer on this thread closes every form it finds, and returns how many
    ''' it closed (the library shows MessageBox on some paths).
    ''' </summary>
    Public Function ClosingMessageBoxes(ByVal action As Action) As Integer
        Dim closed As Integer = 0
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each form As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                                           form.Close()
                                           closed += 1
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return closed
    End Function

    ''' <summary>
    ''' Runs action twice on target, a library object whose connection string is made to allow one
    ''' pooled connection: a connection that the first run leaves open makes the second wait out the
    ''' timeout and fail, or show a message box.
    ''' </summary>
    Public Sub TwiceOnOnePooledConnection(Of T As ACCDAL.DataObject)(ByVal target As T, ByVal action As Action(Of T))
        Dim field As FieldInfo = GetType(ACCDAL.DataObject).GetField("_ConnectionString", BindingFlags.NonPublic Or BindingFlags.Instance)
        field.SetValue(target, CStr(field.GetValue(target)) & "Max Pool Size=1;Connect Timeout=2;")
        Assert.Equal(0, ClosingMessageBoxes(Sub()
                                                action(target)
                                                action(target)
                                            End Sub))
    End Sub

    ''' <summary>
    ''' Runs action, then puts back the application's configuration: on Mono the first web service
    ''' client switches the domain to the web configuration, which lacks ConnectSQLString.
    ''' </summary>
    Public Sub KeepingAppConfig(ByVal action As Action)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        Dim managerField As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", flags)
        Dim settingsField As FieldInfo = GetType(ConfigurationSettings).GetField("config", flags)
        Dim managerSystem As Object = managerField.GetValue(Nothing)
        Dim settingsSystem As Object = settingsField.GetValue(Nothing)
        Try
            action()
        Finally
            managerField.SetValue(Nothing, managerSystem)
            settingsField.SetValue(Nothing, settingsSystem)
        End Try
    End Sub

End Module
