' The typed DataSet of the form: the tables publishers and titles with the columns that
' SqlSelectCommand1 and SqlSelectCommand2 return.
Public Class DataSet1
    Inherits DataSet

    Public Sub New()
        With Tables.Add("publishers").Columns
            .Add("pub_id", Type.GetType("System.String"))
            .Add("pub_name", Type.GetType("System.String"))
        End With
        With Tables.Add("titles").Columns
            .Add("title_id", Type.GetType("System.String"))
            .Add("title", Type.GetType("System.String"))
            .Add("pub_id", Type.GetType("System.String"))
            .Add("price", Type.GetType("System.Decimal"))
        End With
    End Sub

    Public ReadOnly Property publishers() As DataTable
        Get
            Return Tables("publishers")
        End Get
    End Property

End Class
