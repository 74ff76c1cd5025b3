''' <summary>
''' A column of a table or view as the *Fields classes describe it: Name is the column, SPName
''' the stored procedure parameter ("@" + Name).
''' </summary>
Public Class DBFieldInfo

    Public ReadOnly Name As String
    Public ReadOnly SPName As String

    Public Sub New(ByVal Name As String)
        Me.Name = Name
        Me.SPName = "@" & Name
    End Sub

End Class
