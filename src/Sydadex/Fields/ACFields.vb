''' <summary>
''' Columns of table Articolo_CodiciCassa.
''' </summary>
Public NotInheritable Class ACFields

    Public Shared ReadOnly IDArt As New DBFieldInfo("IDArt")

End Class
