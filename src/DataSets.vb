' The data sets of the data classes. Each class fills its own tables, so these stay plain.
Public Class dsBAS100
    Inherits DataSet
End Class

Public Class dsBAS110
    Inherits DataSet
End Class

Public Class dsBAS120
    Inherits DataSet
End Class

Public Class dsBAS130
    Inherits DataSet
End Class

Public Class dsBAS140
    Inherits DataSet
End Class

Public Class dsBAS150
    Inherits DataSet
End Class

Public Class dsBAS160
    Inherits DataSet
End Class

Public Class dsBAS170
    Inherits DataSet
End Class

Public Class dsBIL100
    Inherits DataSet
End Class

Public Class dsVOU100
    Inherits DataSet
End Class

Public Class dsSY110
    Inherits DataSet
End Class

Public Class dsSY118
    Inherits DataSet
End Class

Public Class dsSY130
    Inherits DataSet
End Class

''' <summary>
''' The document checks of TLReport: table TL200 holds one row a rule that a document breaks.
''' </summary>
Public Class dsChck
    Inherits DataSet

    Public Sub New()
        Dim table As DataTable = Tables.Add("TL200")
        table.Columns.Add("ID", GetType(String))
        table.Columns.Add("Date", GetType(String))
        table.Columns.Add("ErrorReason", GetType(String))
        table.Columns.Add("TableName", GetType(String))
    End Sub
End Class
