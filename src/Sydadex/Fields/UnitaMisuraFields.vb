''' <summary>
''' Columns of the UnitaMisura look-up table.
''' </summary>
Public NotInheritable Class UnitaMisuraFields

    Public Shared ReadOnly Codice As New DBFieldInfo("Codice")
    Public Shared ReadOnly Sigla As New DBFieldInfo("Sigla")

End Class
