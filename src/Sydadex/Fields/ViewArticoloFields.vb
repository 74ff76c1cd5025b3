''' <summary>
''' Columns that view viewArticolo adds to table Articolo.
''' </summary>
Public NotInheritable Class ViewArticoloFields

    Public Shared ReadOnly AliquotaIVA As New DBFieldInfo("AliquotaIVA")
    Public Shared ReadOnly CodCategoria As New DBFieldInfo("CodCategoria")
    Public Shared ReadOnly CodClasse As New DBFieldInfo("CodClasse")
    Public Shared ReadOnly CodRepartoCassa As New DBFieldInfo("CodRepartoCassa")
    Public Shared ReadOnly CodSottoClasse As New DBFieldInfo("CodSottoClasse")
    Public Shared ReadOnly CodUnitaMisuraAcq As New DBFieldInfo("CodUnitaMisuraAcq")
    Public Shared ReadOnly CodUnitaMisuraConf As New DBFieldInfo("CodUnitaMisuraConf")
    ''' <summary>
    ''' Each Descr column here has a Cod column with the same stem, except DescrStato, which has
    ''' none in this class.
    ''' </summary>
    Public Shared ReadOnly DescrCategoria As New DBFieldInfo("DescrCategoria")
    Public Shared ReadOnly DescrClasse As New DBFieldInfo("DescrClasse")
    Public Shared ReadOnly DescrRepartoCassa As New DBFieldInfo("DescrRepartoCassa")
    Public Shared ReadOnly DescrSottoClasse As New DBFieldInfo("DescrSottoClasse")
    Public Shared ReadOnly DescrStato As New DBFieldInfo("DescrStato")
    Public Shared ReadOnly UnitaMisuraConf As New DBFieldInfo("UnitaMisuraConf")

End Class
