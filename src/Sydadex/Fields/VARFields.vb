''' <summary>
''' Columns of view viewArticolo_VariazioniOfferte.
''' </summary>
Public NotInheritable Class VARFields

    Public Shared ReadOnly IDArt As New DBFieldInfo("IDArt")
    Public Shared ReadOnly IDOffertaDettaglio As New DBFieldInfo("IDOffertaDettaglio")

End Class
