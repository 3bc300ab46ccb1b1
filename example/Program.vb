' The library's start: adds a user and logs in, then adds two departments and lists them.
Module Program

    Sub Main()
        Dim users As New ACCDAL.SY110
        Dim userSet As DataSet = users.CreateDataSet()
        ' The ID is fetched before the row exists and written into it, so the same value reaches
        ' UpdateData and the login check below.
        Dim userId As String = users.AddUserID("")
        Dim user As DataRow = userSet.Tables("Users").NewRow()
        user("UserID") = userId
        user("UserName") = "Demo"
        user("PasswordCode") = "secret"
        userSet.Tables("Users").Rows.Add(user)
        Console.WriteLine("Added user {0}: {1}", userId, users.UpdateData(userSet))
        Console.WriteLine("Login as {0}: {1}", userId, New ACCDAL.UserAuth().LoginValidated(userId, "secret"))

        Dim departments As New ACCDAL.BAS110
        For Each name As String In New String() {"Sales", "Accounts"}
            ' Each department gets its own new data set, so each UpdateData call gets only this
            ' loop's added row beside whatever CreateDataSet loaded.
            Dim depSet As DataSet = departments.CreateDataSet()
            Dim row As DataRow = depSet.Tables("Department").NewRow()
            row("DepNo") = departments.AddNo("")
            row("DepName") = name
            depSet.Tables("Department").Rows.Add(row)
            Console.WriteLine("Added department {0} {1}: {2}", row("DepNo"), name, departments.UpdateData(depSet))
        Next

        Console.WriteLine("Departments:")
        ' CreateDataSet is called again after both saves, so the list shows the departments as
        ' read back, not the rows built in the loop.
        For Each row As DataRow In departments.CreateDataSet().Tables("Department").Rows
            Console.WriteLine("  {0}  {1}", row("DepNo"), row("DepName"))
        Next
        Console.WriteLine("Next number: {0}", departments.AddNo(""))
    End Sub

End Module
