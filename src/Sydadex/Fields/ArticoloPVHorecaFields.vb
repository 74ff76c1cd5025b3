''' <summary>
''' Columns of view viewArticolo_PuntoVendita_HoReCa.
''' </summary>
Public NotInheritable Class ArticoloPVHorecaFields

    Public Shared ReadOnly IDArt As New DBFieldInfo("IDArt")
    Public Shared ReadOnly IDPV As New DBFieldInfo("IDPV")

End Class
