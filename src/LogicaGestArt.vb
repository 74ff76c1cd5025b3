' Keeps article purchase and sale prices per price cluster. It computes proposed sale prices,
' either from new purchase prices or from arithmetic rules, and saves them through business
' objects built on _DBParams. Changes are recorded in the sale-price and purchase-price history.
' Sale prices are handled as five VAT-inclusive positions, where a zero new value means no price,
' and CheckVarPrzVend is the shared test that decides whether a change is real. Saving also
' reopens closed articles, flags shelf labels for the local cluster, and copies prices to other
' clusters and to articles of the same group. Calculation sessions can be stored as XML files
' under a Tmp folder and read back.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared.MathFunctions

''' <summary>
''' Holds no state apart from _DBParams. Every method opens its own business objects inside Using
''' blocks, so nothing is cached between calls and the public methods can be called in any order.
''' </summary>
Public Class LogicaGestArt

    ''' <summary>
    ''' Connection settings passed to every business object and to MSSqlServer.OpenDBConn. Only the
    ''' first constructor sets them.
    ''' </summary>
    Private _DBParams As DBParams

    Public Sub New(ByVal DBParams As DBParams)
        _DBParams = DBParams
    End Sub

    ''' <summary>
    ''' Leaves _DBParams unset. The members that never read it still work: CheckVarPrzVend, both
    ''' backup file-name builders, GetPrzVendArtFromBackup, both RestoreInfoGestPrzVendArt overloads
    ''' and CalcolaPrezziVendita. Every other member passes the unset value on.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True as soon as a position with a nonzero new price differs from the old price at
    ''' the same index; zero new prices are skipped and never count as a change. The ByRef flags are
    ''' written only when position 0 is nonzero. Example: new {2.50,0,0,0,0} against old
    ''' {2.00,1.80,0,0,0} gives True with VarPrzBaseInc True. New {0,3.00,0,0,0} against old
    ''' {2.00,3.00,0,0,0} gives False and leaves both flags as they were.
    ''' </summary>
    Private Function CheckVarPrzVend(PrezziNew() As Decimal, PrezziOld() As Decimal, Optional ByRef VarPrzBaseDec As Boolean = False, Optional ByRef VarPrzBaseInc As Boolean = False) As Boolean

        Dim ret As Boolean = False

        ' The loop runs over PrezziNew, so PrezziOld needs at least as many elements. Every caller
        ' in this class passes five-element arrays.
        For i As Integer = 0 To PrezziNew.GetUpperBound(0)

            If PrezziNew(i) <> Decimal.Zero Then

                ' Because the loop exits on the first True, the final result is True exactly when
                ' some nonzero position differs. A later equal position cannot turn it back to
                ' False.
                ret = (PrezziNew(i) <> PrezziOld(i))

                If i = 0 Then
                    ' The direction flags compare old against new at position 0 only. Equal base
                    ' prices leave both False, so a change that is only in positions 2 to 5
                    ' reports neither direction.
                    VarPrzBaseDec = (PrezziOld(i) > PrezziNew(i))
                    VarPrzBaseInc = (PrezziOld(i) < PrezziNew(i))
                End If

                If ret Then
                    Exit For
                End If

            End If

        Next

        Return ret

    End Function

    ''' <summary>
    ''' Writes one sale-price history record for the cluster and article, stamped with the current
    ''' time and the given cause. It takes the five VAT-inclusive prices from PrezziNew(0) to
    ''' PrezziNew(4), so PrezziNew needs at least five elements. The record is always saved through
    ''' ArtStoricoPrezziVend. When StoricoPrezziVend is given, the same record is also converted by
    ''' Item2DataRow, using the cause and cluster lookup tables, and appended as a row, so a
    ''' displayed history stays current without a reread. The saving methods in this class pass
    ''' Nothing for all three tables.
    ''' </summary>
    Private Sub UpdStoricoPrzVend(ByVal IDClusterPrezzi As Integer, ByVal IDArt As Integer, ByVal Causale As ArtStoricoPrezziVend.Causale,
                                  ByVal PrezziNew() As Decimal, ByRef StoricoPrezziVend As DataTable,
                                  ByVal CausaliStoricoPrezziVend As DataTable, ByVal ClustersPuntiVendita As DataTable)

        Dim StoricoPrezzoVend As ArtStoricoPrezziVend.ArtStoricoPrezzoVend = Nothing

        ' SetDefault runs before any field is assigned, so every field not set below keeps its
        ' default.
        StoricoPrezzoVend.SetDefault()
        StoricoPrezzoVend.IDClusterPrezzi = IDClusterPrezzi
        StoricoPrezzoVend.IDArt = IDArt
        StoricoPrezzoVend.Data = Now
        StoricoPrezzoVend.CodCausale = Causale
        StoricoPrezzoVend.PrezzoVendIvato = PrezziNew(0)
        StoricoPrezzoVend.PrezzoVendIvato2 = PrezziNew(1)
        StoricoPrezzoVend.PrezzoVendIvato3 = PrezziNew(2)
        StoricoPrezzoVend.PrezzoVendIvato4 = PrezziNew(3)
        StoricoPrezzoVend.PrezzoVendIvato5 = PrezziNew(4)

        Using BizStoricoPrezziVend As New ArtStoricoPrezziVend(_DBParams)
            BizStoricoPrezziVend.AddItem(StoricoPrezzoVend)
        End Using

        If StoricoPrezziVend IsNot Nothing Then
            Dim rowStoricoPrezzoVend As DataRow = StoricoPrezziVend.NewRow()
            ArtStoricoPrezziVend.Item2DataRow(StoricoPrezzoVend, rowStoricoPrezzoVend,
                                              CausaliStoricoPrezziVend, ClustersPuntiVendita)
            StoricoPrezziVend.Rows.Add(rowStoricoPrezzoVend)
        End If

    End Sub

    ''' <summary>
    ''' Reads the five VAT-inclusive prices from two rows with the same columns into parallel
    ''' arrays. History is written only when CheckVarPrzVend reports a change in a nonzero new
    ''' position. PrezziOld must be an actual row, because its columns are read directly.
    ''' </summary>
    Private Sub UpdStoricoPrzVend(ByVal PrezziNew As DataRow, ByVal PrezziOld As DataRow, ByVal Causale As ArtStoricoPrezziVend.Causale,
                                  ByRef StoricoPrezziVend As DataTable, ByVal CausaliStoricoPrezziVend As DataTable,
                                  ByVal ClustersPuntiVendita As DataTable)

        Dim IDClusterPrezzi As Integer = CInt(PrezziNew("IDClusterPrezzi"))
        Dim IDArt As Integer = CInt(PrezziNew("IDArt"))
        Dim IDArtPrezzoVendCluster As Long = CLng(PrezziNew("IDArtPrezzoVendCluster"))

        Dim NewPrezziVend() As Decimal = {CDec(PrezziNew("PrezzoVendIvato")), CDec(PrezziNew("PrezzoVendIvato2")),
                                          CDec(PrezziNew("PrezzoVendIvato3")), CDec(PrezziNew("PrezzoVendIvato4")),
                                          CDec(PrezziNew("PrezzoVendIvato5"))}
        Dim OldPrezziVend() As Decimal = {CDec(PrezziOld("PrezzoVendIvato")), CDec(PrezziOld("PrezzoVendIvato2")),
                                          CDec(PrezziOld("PrezzoVendIvato3")), CDec(PrezziOld("PrezzoVendIvato4")),
                                          CDec(PrezziOld("PrezzoVendIvato5"))}

        If CheckVarPrzVend(NewPrezziVend, OldPrezziVend) Then
            UpdStoricoPrzVend(IDClusterPrezzi, IDArt, Causale, NewPrezziVend, StoricoPrezziVend,
                              CausaliStoricoPrezziVend, ClustersPuntiVendita)
        End If

    End Sub

    ''' <summary>
    ''' Pairs each row of PrezziVendCluster with the row of PrezziVendClusterOld that has the same
    ''' (IDClusterPrezzi, IDArt) and updates the history for each pair. For Rows.Find with a
    ''' two-value array, PrezziVendClusterOld needs a primary key of exactly those two columns in
    ''' that order. Every new row also needs a matching old row, since the pair overload reads its
    ''' prices directly.
    ''' </summary>
    Public Sub UpdStoricoPrzVend(ByVal PrezziVendCluster As DataTable, ByVal PrezziVendClusterOld As DataTable, ByVal Causale As ArtStoricoPrezziVend.Causale,
                                 ByRef StoricoPrezziVend As DataTable, ByVal CausaliStoricoPrezziVend As DataTable, ByVal ClustersPuntiVendita As DataTable)

        Dim rowPrezzoVendClusterOld As DataRow

        For Each rowPrezzoVendCluster As DataRow In PrezziVendCluster.Rows

            rowPrezzoVendClusterOld = PrezziVendClusterOld.Rows.Find({rowPrezzoVendCluster("IDClusterPrezzi"),
                                                                     rowPrezzoVendCluster("IDArt")})

            UpdStoricoPrzVend(rowPrezzoVendCluster, rowPrezzoVendClusterOld, Causale, StoricoPrezziVend,
                              CausaliStoricoPrezziVend, ClustersPuntiVendita)

        Next

    End Sub

    ''' <summary>
    ''' Fills one purchase-price history record with the supplier, supplier article code, cause,
    ''' date and cost breakdown passed in, and saves it through ArticoloStoricoPrezziAcq. Unlike the
    ''' sale-price version, nothing is mirrored into a DataTable. Callers pass IDFornitore -1 and an
    ''' empty CodArtForn when no breakdown is known.
    ''' </summary>
    Private Sub UpdStoricoPrzAcq(ByVal IDClusterPrezzi As Integer, ByVal IDArt As Integer, ByVal IDFornitore As Integer,
                                 ByVal CodArtForn As String, ByVal Causale As ArticoloStoricoPrezziAcq.Causale, ByVal Data As Date,
                                 ByVal PrezzoAcq As Decimal, ByVal CostoAggVal As Decimal, ByVal CostoAggPerc As Decimal,
                                 ByVal ScontoVal As Decimal, ScontoPerc As String, ByVal ScontoMerce As String,
                                 ByVal Ventilazioni As Decimal, ByVal PrezzoAcqNetto As Decimal)

        Dim StoricoPrezzoAcq As ArticoloStoricoPrezziAcq.ArticoloStoricoPrezzoAcq = Nothing

        StoricoPrezzoAcq.SetDefault()
        StoricoPrezzoAcq.IDClusterPrezzi = IDClusterPrezzi
        StoricoPrezzoAcq.IDArt = IDArt
        StoricoPrezzoAcq.Data = Data
        StoricoPrezzoAcq.IDFornitore = IDFornitore
        StoricoPrezzoAcq.CodArtForn = CodArtForn
        StoricoPrezzoAcq.CodCausale = Causale
        StoricoPrezzoAcq.PrezzoAcq = PrezzoAcq
        StoricoPrezzoAcq.CostoAggVal = CostoAggVal
        StoricoPrezzoAcq.CostoAggPerc = CostoAggPerc
        StoricoPrezzoAcq.ScontoVal = ScontoVal
        StoricoPrezzoAcq.ScontoPerc = ScontoPerc
        StoricoPrezzoAcq.ScontoMerce = ScontoMerce
        StoricoPrezzoAcq.Ventilazioni = Ventilazioni
        StoricoPrezzoAcq.PrezzoAcqNetto = PrezzoAcqNetto

        Using BizStoricoPrezziAcq As New ArticoloStoricoPrezziAcq(_DBParams)
            BizStoricoPrezziAcq.AddItem(StoricoPrezzoAcq)
        End Using

    End Sub

    ''' <summary>
    ''' For each row, finds the old row with the same (IDClusterPrezzi, IDArt) key. It writes a
    ''' purchase-history record only when PrezzoAcq differs from the old row's PrezzoAcq. The cost
    ''' breakdown comes from the row's InfoPrezzoAcq text. When that text is empty, the gross price
    ''' recorded is the purchase price itself, with no costs, discounts or supplier. Ventilazioni is
    ''' recorded as zero on this path, and the net price is the new PrezzoAcq.
    ''' </summary>
    Public Sub UpdStoricoPrzAcq(ByVal PrezziVendCluster As DataTable, ByVal PrezziVendClusterOld As DataTable,
                                  ByVal Causale As ArticoloStoricoPrezziAcq.Causale, ByVal Data As Date)

        Dim rowPrezzoVendClusterOld As DataRow
        Dim IDClusterPrezzi, IDArt As Integer
        Dim PrezzoAcq, PrezzoAcqStorico, CostoAggVal, CostoAggPerc, ScontoVal, PrezzoAcqNetto As Decimal
        Dim InfoPrezzoAcq, ScontoPerc, ScontoMerce, CodArtForn As String
        Dim IDFornitore As Integer

        For Each rowPrezzoVendCluster As DataRow In PrezziVendCluster.Rows

            IDClusterPrezzi = CInt(rowPrezzoVendCluster("IDClusterPrezzi"))
            IDArt = CInt(rowPrezzoVendCluster("IDArt"))
            InfoPrezzoAcq = rowPrezzoVendCluster("InfoPrezzoAcq").ToString.Trim
            PrezzoAcq = CDec(rowPrezzoVendCluster("PrezzoAcq"))

            ' Same lookup as in UpdStoricoPrzVend: PrezziVendClusterOld needs its primary key on
            ' (IDClusterPrezzi, IDArt) and a row for each new row.
            rowPrezzoVendClusterOld = PrezziVendClusterOld.Rows.Find({rowPrezzoVendCluster("IDClusterPrezzi"),
                                                                     rowPrezzoVendCluster("IDArt")})

            If String.IsNullOrEmpty(InfoPrezzoAcq) Then

                PrezzoAcqStorico = PrezzoAcq
                CostoAggVal = Decimal.Zero
                CostoAggPerc = Decimal.Zero
                ScontoVal = Decimal.Zero
                ScontoPerc = String.Empty
                ScontoMerce = String.Empty
                IDFornitore = -1
                CodArtForn = String.Empty

            Else

                ' InfoPrezzoAcq is pipe-separated. Fields 0 to 3 are decimals parsed with the
                ' invariant culture, so '.' is the decimal point on any machine. Fields 4 and 5
                ' stay text, 8 is the supplier id and 9 the supplier article code; 6 and 7 are not
                ' read here, and a non-empty value must have at least ten fields. Example:
                ' '12.5|0|0|0.5|10+5||x|0|42|ABC' gives gross 12.5, discount value 0.5, discount
                ' text '10+5', supplier 42 and code 'ABC'.
                Dim InfoPrezzoAcqSplitted() As String = InfoPrezzoAcq.Split("|")

                PrezzoAcqStorico = Decimal.Parse(InfoPrezzoAcqSplitted(0), NumberStyles.Any, CultureInfo.InvariantCulture)
                CostoAggVal = Decimal.Parse(InfoPrezzoAcqSplitted(1), NumberStyles.Any, CultureInfo.InvariantCulture)
                CostoAggPerc = Decimal.Parse(InfoPrezzoAcqSplitted(2), NumberStyles.Any, CultureInfo.InvariantCulture)
                ScontoVal = Decimal.Parse(InfoPrezzoAcqSplitted(3), NumberStyles.Any, CultureInfo.InvariantCulture)
                ScontoPerc = InfoPrezzoAcqSplitted(4)
                ScontoMerce = InfoPrezzoAcqSplitted(5)
                ' An empty supplier field maps to -1, the same value used when there is no
                ' breakdown at all.
                If Not String.IsNullOrEmpty(InfoPrezzoAcqSplitted(8)) Then
                    IDFornitore = Integer.Parse(InfoPrezzoAcqSplitted(8))
                Else
                    IDFornitore = -1
                End If
                CodArtForn = InfoPrezzoAcqSplitted(9)

            End If

            ' PrezzoAcqNetto here holds the old row's purchase price and is used only for the
            ' comparison below. The record's net price is the new PrezzoAcq.
            PrezzoAcqNetto = CDec(rowPrezzoVendClusterOld("PrezzoAcq"))

            If PrezzoAcq <> PrezzoAcqNetto Then
                UpdStoricoPrzAcq(IDClusterPrezzi, IDArt, IDFornitore, CodArtForn, Causale, Data, PrezzoAcqStorico, CostoAggVal, CostoAggPerc, ScontoVal,
                                 ScontoPerc, ScontoMerce, Decimal.Zero, PrezzoAcq)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Applies today's sale-price history rows whose cause is FlussoDati, in order of article and
    ''' then cluster. Each row is compared with the article's current cluster prices. When a nonzero
    ''' position differs, those nonzero positions are copied into the cluster record, each net price
    ''' is derived with MenoIVA and the article's VAT rate, and the record is saved. For the local
    ''' cluster, a closed article then gets shelf-label flags or is reopened. For any other cluster,
    ''' SetArtStatus is called with Aperto and True.
    ''' </summary>
    Public Sub CheckApplicazionePrezziVendFuturi(ByVal IDClusterPrezziLocale As Integer)

        Using BizArt As New Articoli(_DBParams),
            BizEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams),
            BizPrezziVendCluster As New ArtPrezziVendCluster(_DBParams),
            BizStoricoPrezziVend As New ArtStoricoPrezziVend(_DBParams)

            ' The date field is compared with today formatted as yyyyMMdd text. The cause field is
            ' compared with the enum's number, because the D format writes an enum as its integer
            ' value. ItemList receives the string as it is.
            Dim rowFilter As String = String.Format("{0} = '{1:yyyyMMdd}' AND {2} = {3:D}", ArtStoricoPrezziVend.TableField_Data, Now.Date,
                                                    ArtStoricoPrezziVend.TableField_CodCausale, ArtStoricoPrezziVend.Causale.FlussoDati)
            Dim rowSort As String = String.Format("{0}, {1}", ArtStoricoPrezziVend.TableField_IDArt, ArtStoricoPrezziVend.TableField_IDClusterPrezzi)
            Dim StoricoPrezziVend As DataTable = BizStoricoPrezziVend.ItemList(Nothing, rowFilter, rowSort)
            Dim NewPrezziVend(), OldPrezziVend() As Decimal
            Dim VarPrezziVend, VarPrezzoBaseDec, VarPrezzoBaseInc As Boolean
            Dim ArtPrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing
            Dim Articolo As Articoli.Articolo = Nothing
            Dim artStoricoPrezzoVend As DataRow

            For rowIndex As Integer = 0 To StoricoPrezziVend.Rows.Count - 1

                artStoricoPrezzoVend = StoricoPrezziVend.Rows(rowIndex)
                ' Reset for every row, because CheckVarPrzVend leaves the flags untouched when the
                ' new base price is zero. Without the reset, a previous row's direction would
                ' carry over.
                VarPrezzoBaseDec = False : VarPrezzoBaseInc = False

                ArtPrezzoVendCluster = BizPrezziVendCluster.GetItem(CInt(artStoricoPrezzoVend("IDArt")), CInt(artStoricoPrezzoVend("IDClusterPrezzi")))

                OldPrezziVend = {ArtPrezzoVendCluster.PrezzoVendIvato, ArtPrezzoVendCluster.PrezzoVendIvato2,
                                 ArtPrezzoVendCluster.PrezzoVendIvato3, ArtPrezzoVendCluster.PrezzoVendIvato4,
                                 ArtPrezzoVendCluster.PrezzoVendIvato5}
                NewPrezziVend = {CDec(artStoricoPrezzoVend("PrezzoVendIvato")), CDec(artStoricoPrezzoVend("PrezzoVendIvato2")),
                                 CDec(artStoricoPrezzoVend("PrezzoVendIvato3")), CDec(artStoricoPrezzoVend("PrezzoVendIvato4")),
                                 CDec(artStoricoPrezzoVend("PrezzoVendIvato5"))}
                ' Example: current {2.00,1.80,0,0,0} against history {2.20,0,0,0,0} counts as a
                ' change with VarPrezzoBaseInc True. Position 1 then keeps 1.80 because of the
                ' zero checks below.
                VarPrezziVend = CheckVarPrzVend(NewPrezziVend, OldPrezziVend, VarPrezzoBaseDec, VarPrezzoBaseInc)

                If VarPrezziVend Then

                    ' The article is read only for changed rows, to get its VAT rate for the net
                    ' prices and its state for the checks below.
                    Articolo = BizArt.GetItem(ArtPrezzoVendCluster.IDArt)

                    ' As in CheckVarPrzVend, a zero new price means "no price": every position,
                    ' the base one included, keeps its current value when the new one is zero.
                    If NewPrezziVend(0) <> Decimal.Zero Then
                        ArtPrezzoVendCluster.PrezzoVendIvato = NewPrezziVend(0)
                        ArtPrezzoVendCluster.PrezzoVend = MenoIVA(NewPrezziVend(0), Articolo.AliquotaIVA)
                    End If

                    If NewPrezziVend(1) <> Decimal.Zero Then
                        ArtPrezzoVendCluster.PrezzoVendIvato2 = NewPrezziVend(1)
                        ArtPrezzoVendCluster.PrezzoVend2 = MenoIVA(NewPrezziVend(1), Articolo.AliquotaIVA)
                    End If

                    If NewPrezziVend(2) <> Decimal.Zero Then
                        ArtPrezzoVendCluster.PrezzoVendIvato3 = NewPrezziVend(2)
                        ArtPrezzoVendCluster.PrezzoVend3 = MenoIVA(NewPrezziVend(2), Articolo.AliquotaIVA)
                    End If

                    If NewPrezziVend(3) <> Decimal.Zero Then
                        ArtPrezzoVendCluster.PrezzoVendIvato4 = NewPrezziVend(3)
                        ArtPrezzoVendCluster.PrezzoVend4 = MenoIVA(NewPrezziVend(3), Articolo.AliquotaIVA)
                    End If

                    If NewPrezziVend(4) <> Decimal.Zero Then
                        ArtPrezzoVendCluster.PrezzoVendIvato5 = NewPrezziVend(4)
                        ArtPrezzoVendCluster.PrezzoVend5 = MenoIVA(NewPrezziVend(4), Articolo.AliquotaIVA)
                    End If

                    ' Saved once per changed row, after all nonzero positions are set.
                    BizPrezziVendCluster.AddItem(ArtPrezzoVendCluster)

                    ' For the local cluster, a closed article is flagged for a shelf label when
                    ' the base price went up or down. If the change lies only in positions 2 to 5,
                    ' or the new base is zero, the article is reopened with False as third
                    ' argument instead. An open local article is left as it is.
                    If ArtPrezzoVendCluster.IDClusterPrezzi = IDClusterPrezziLocale Then

                        ' VERIFICO E AGGIORNO SCAFFALI SOLO PER IL PUNTO VENDITA LOCALE
                        If Articolo.CodStato = Articolo_CodStato.Chiuso Then
                            If VarPrezzoBaseDec OrElse VarPrezzoBaseInc Then
                                BizEtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo.ID, 0,
                                                                                False, False, False, False,
                                                                                VarPrezzoBaseDec, VarPrezzoBaseInc,
                                                                                False, Nothing, False)
                            Else
                                BizArt.SetArtStatus(Articolo.ID, Articolo_CodStato.Aperto, False)
                            End If
                        End If

                    Else

                        ' For other clusters the article is set to Aperto with third argument
                        ' True, whatever its current state.
                        BizArt.SetArtStatus(Articolo.ID, Articolo_CodStato.Aperto, True)

                    End If

                End If

            Next

        End Using

    End Sub

    ''' <summary>
    ''' Handles today's history rows whose cause is PrezzoConsCeDi, whose PrezzoVendIvato carries
    ''' the recommended price. A different recommended price is stored on the cluster record with
    ''' today's date and code DaValutare. It becomes the base price only when UsaPrzVendCons is True
    ''' or the record has no base price yet. In that case the VAT-inclusive and net base prices are
    ''' set, the record is saved and the local-cluster shelf and status handling of
    ''' CheckApplicazionePrezziVendFuturi follows. Positions 2 to 5 are never touched.
    ''' </summary>
    Public Sub CheckApplicazionePrezziVendConsCeDi(ByVal IDClusterPrezziLocale As Integer, ByVal UsaPrzVendCons As Boolean)

        Using BizArt As New Articoli(_DBParams),
            BizEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams),
            BizPrezziVendCluster As New ArtPrezziVendCluster(_DBParams),
            BizStoricoPrezziVend As New ArtStoricoPrezziVend(_DBParams)

            Dim rowFilter As String = String.Format("{0} = '{1:yyyyMMdd}' AND {2} = {3:D}", ArtStoricoPrezziVend.TableField_Data, Now.Date,
                                                    ArtStoricoPrezziVend.TableField_CodCausale, ArtStoricoPrezziVend.Causale.PrezzoConsCeDi)
            Dim rowSort As String = String.Format("{0}, {1}", ArtStoricoPrezziVend.TableField_IDArt, ArtStoricoPrezziVend.TableField_IDClusterPrezzi)
            Dim StoricoPrezziVend As DataTable = BizStoricoPrezziVend.ItemList(Nothing, rowFilter, rowSort)
            Dim PrzCons As Decimal
            Dim VarPrezzoBaseDec, VarPrezzoBaseInc As Boolean
            Dim Articolo As Articoli.Articolo = Nothing
            Dim ArtPrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing
            Dim artStoricoPrezzoVend As DataRow

            For rowIndex As Integer = 0 To StoricoPrezziVend.Rows.Count - 1

                artStoricoPrezzoVend = StoricoPrezziVend.Rows(rowIndex)
                VarPrezzoBaseDec = False : VarPrezzoBaseInc = False

                ' The article is read for every row, before it is known whether anything will
                ' change. Its ID then selects the cluster record.
                Articolo = BizArt.GetItem(CInt(artStoricoPrezzoVend("IDArt")))
                ArtPrezzoVendCluster = BizPrezziVendCluster.GetItem(Articolo.ID, CInt(artStoricoPrezzoVend("IDClusterPrezzi")))
                PrzCons = CDec(artStoricoPrezzoVend("PrezzoVendIvato"))

                ' NEL CASO IN CUI SIA DICHIARATO UN NUOVO PREZZO DI VENDITA CONSIGLIATO
                ' LO AGGIORNO MA NON APPLICO AI PREZZI EFFETTIVI NON PREVEDENDO UN IVG DI DIFFERENZA

                If ArtPrezzoVendCluster.PrezzoVendConsigliato <> PrzCons Then
                    ' The recommended price is stamped and saved whether or not it is applied to
                    ' the actual prices below.
                    ArtPrezzoVendCluster.PrezzoVendConsigliato = PrzCons
                    ArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                    ArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.DaValutare
                    BizPrezziVendCluster.AddItem(ArtPrezzoVendCluster)
                End If

                ' Example: base 0, recommended 3.90, UsaPrzVendCons False. The zero base lets the
                ' update through, VarPrezzoBaseInc becomes True, and a closed local article gets
                ' an increase flag. With base 3.50 and UsaPrzVendCons False, only the recommended
                ' price is stored.
                If UsaPrzVendCons OrElse ArtPrezzoVendCluster.PrezzoVendIvato = Decimal.Zero Then

                    If ArtPrezzoVendCluster.PrezzoVendIvato <> PrzCons Then

                        VarPrezzoBaseDec = ArtPrezzoVendCluster.PrezzoVendIvato > PrzCons
                        VarPrezzoBaseInc = ArtPrezzoVendCluster.PrezzoVendIvato < PrzCons

                        ArtPrezzoVendCluster.PrezzoVendIvato = PrzCons
                        ArtPrezzoVendCluster.PrezzoVend = MenoIVA(PrzCons, Articolo.AliquotaIVA)

                        ' AddItem can run twice for the same record in one pass: once above for
                        ' the recommended price, and here with both the recommended and the base
                        ' prices set.
                        BizPrezziVendCluster.AddItem(ArtPrezzoVendCluster)

                        If ArtPrezzoVendCluster.IDClusterPrezzi = IDClusterPrezziLocale Then

                            ' VERIFICO E AGGIORNO SCAFFALI SOLO PER IL PUNTO VENDITA LOCALE
                            If Articolo.CodStato = Articolo_CodStato.Chiuso Then
                                If VarPrezzoBaseDec OrElse VarPrezzoBaseInc Then
                                    BizEtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo.ID, 0,
                                                                                    False, False, False, False,
                                                                                    VarPrezzoBaseDec, VarPrezzoBaseInc,
                                                                                    False, Nothing, False)
                                Else
                                    BizArt.SetArtStatus(Articolo.ID, Articolo_CodStato.Aperto, False)
                                End If
                            End If

                        Else

                            BizArt.SetArtStatus(Articolo.ID, Articolo_CodStato.Aperto, True)

                        End If

                    End If

                End If

            Next

        End Using

    End Sub

    ''' <summary>
    ''' Copies the group article's prices into Tables(0) through the DataTable overload.
    ''' </summary>
    Public Sub CopiaPrezziVenditaGruppoArticoli(ByVal IDArt As Integer, ByVal IDArtGruppo As Integer, ByRef PrezziVendCluster As DataSet)

        CopiaPrezziVenditaGruppoArticoli(IDArt, IDArtGruppo, PrezziVendCluster.Tables(0))

        Dim rowPrezziVendCluster, rowPrezziVendCluListino As DataRow

        For Each rowPrezziVendCluster In PrezziVendCluster.Tables(0).Rows

            For indexDT As Integer = 1 To PrezziVendCluster.Tables.Count - 1

                rowPrezziVendCluListino = PrezziVendCluster.Tables(indexDT).Rows.Find({rowPrezziVendCluster("IDClusterPrezzi"), IDArt})

            Next

        Next

    End Sub

    ''' <summary>
    ''' Copies the five net and VAT-inclusive sale prices of article IDArtGruppo, cluster by
    ''' cluster, into the matching rows of PrezziVendCluster for IDArt. Each target row keeps its
    ''' own PrezzoAcq, and margin and markup are recomputed against it for all five positions.
    ''' PrezziVendCluster needs a primary key on (IDClusterPrezzi, IDArt) and a row for every
    ''' cluster where IDArtGruppo has prices. Changes stay in the DataTable; nothing is saved.
    ''' </summary>
    Public Sub CopiaPrezziVenditaGruppoArticoli(ByVal IDArt As Integer, ByVal IDArtGruppo As Integer, ByRef PrezziVendCluster As DataTable)

        Using BizPrezziVendCluster As New ArtPrezziVendCluster(_DBParams)

            Dim filterCondition As String = String.Format("{0} = {1}", ArtPrezziVendCluster.FieldNames.IDArt, IDArtGruppo)
            Dim PrezziVend As DataTable = BizPrezziVendCluster.ItemList(Nothing, filterCondition, Nothing)
            Dim PrezzoAcq, PrezzoVend As Decimal

            For Each rowPrezziVend As DataRow In PrezziVend.Rows

                Dim rowPrezzoVendCluster As DataRow = PrezziVendCluster.Rows.Find({rowPrezziVend("IDClusterPrezzi"), IDArt})

                ' Margin and markup pair the target's purchase price with the group's net price.
                ' With a target PrezzoAcq of 2.00 and a group PrezzoVend of 2.50, both come from
                ' CalcolaMargine and CalcolaRicarico of 2.50 against 2.00.
                PrezzoAcq = CDec(rowPrezzoVendCluster("PrezzoAcq"))

                PrezzoVend = CDec(rowPrezziVend("PrezzoVend"))
                rowPrezzoVendCluster("PercMargine") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PercRicarico") = CalcolaRicarico(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PrezzoVend") = rowPrezziVend("PrezzoVend")
                rowPrezzoVendCluster("PrezzoVendIvato") = rowPrezziVend("PrezzoVendIvato")

                PrezzoVend = CDec(rowPrezziVend("PrezzoVend2"))
                rowPrezzoVendCluster("PercMargine2") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PercRicarico2") = CalcolaRicarico(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PrezzoVend2") = rowPrezziVend("PrezzoVend2")
                rowPrezzoVendCluster("PrezzoVendIvato2") = rowPrezziVend("PrezzoVendIvato2")

                PrezzoVend = CDec(rowPrezziVend("PrezzoVend3"))
                rowPrezzoVendCluster("PercMargine3") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PercRicarico3") = CalcolaRicarico(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PrezzoVend3") = rowPrezziVend("PrezzoVend3")
                rowPrezzoVendCluster("PrezzoVendIvato3") = rowPrezziVend("PrezzoVendIvato3")

                PrezzoVend = CDec(rowPrezziVend("PrezzoVend4"))
                rowPrezzoVendCluster("PercMargine4") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PercRicarico4") = CalcolaRicarico(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PrezzoVend4") = rowPrezziVend("PrezzoVend4")
                rowPrezzoVendCluster("PrezzoVendIvato4") = rowPrezziVend("PrezzoVendIvato4")

                PrezzoVend = CDec(rowPrezziVend("PrezzoVend5"))
                rowPrezzoVendCluster("PercMargine5") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PercRicarico5") = CalcolaRicarico(PrezzoVend, PrezzoAcq)
                rowPrezzoVendCluster("PrezzoVend5") = rowPrezziVend("PrezzoVend5")
                rowPrezzoVendCluster("PrezzoVendIvato5") = rowPrezziVend("PrezzoVendIvato5")

            Next

        End Using

    End Sub

    ''' <summary>
    ''' Copies a cluster price record to every other article of the same group in the same cluster.
    ''' For each sibling, it reads the sibling's stored record only for its ID and previous base
    ''' price. It then puts the sibling's ID and IDArt into the passed record and saves it for the
    ''' sibling. A closed sibling whose VAT-inclusive base price changed is reopened with UpdItem
    ''' and flagged for a shelf label in the direction of the change. IDArt -1 excludes no article.
    ''' </summary>
    Private Sub PropagaPrezziGruppoArticoli(ByVal IDArt As Integer, ByVal IDGruppoArt As Integer, ByVal Articolo_PrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster)

        Using BizArt As New Articoli(_DBParams),
            BizPrezziVendCluster As New ArtPrezziVendCluster(_DBParams),
            BizEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams)

            Dim rowFilter As String = String.Format("{0} = {1}", ArticoloFields.IDGruppoArt.Name, IDGruppoArt)
            Dim artPrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster
            Dim VarPrezzoBaseDec, VarPrezzoBaseInc As Boolean         ' FLAG PER INDICARE CHE IL PREZZO BASE E' DIMINUITO O AUMENTATO

            ' The exclusion is appended as raw text with a literal IDArt column name. For article
            ' 12 the filter gains ' AND IDArt <> 12'.
            If IDArt <> -1 Then
                rowFilter = rowFilter & " AND IDArt <> " & IDArt
            End If

            For Each idArtGruppo As Integer In BizArt.GetItemIDs(rowFilter)

                artPrezzoVendCluster = BizPrezziVendCluster.GetItem(idArtGruppo, Articolo_PrezzoVendCluster.IDClusterPrezzi)

                ' The passed record is reused for every sibling, so from here on its ID and IDArt
                ' are the current sibling's. The article read just below is therefore the sibling.
                Articolo_PrezzoVendCluster.ID = artPrezzoVendCluster.ID
                Articolo_PrezzoVendCluster.IDArt = idArtGruppo
                BizPrezziVendCluster.AddItem(Articolo_PrezzoVendCluster)

                Dim articolo_Prezzi As Articoli.Articolo = BizArt.GetItem(Articolo_PrezzoVendCluster.IDArt)

                ' The comparison uses the sibling's own previous base price, read before the
                ' overwrite. A sibling at 1.90 receiving 2.10 gives VarPrezzoBaseInc True.
                If articolo_Prezzi.CodStato = Articolo_CodStato.Chiuso AndAlso Articolo_PrezzoVendCluster.PrezzoVendIvato <> artPrezzoVendCluster.PrezzoVendIvato Then
                    articolo_Prezzi.CodStato = Articolo_CodStato.Aperto
                    BizArt.UpdItem(articolo_Prezzi)

                    VarPrezzoBaseDec = (artPrezzoVendCluster.PrezzoVendIvato > Articolo_PrezzoVendCluster.PrezzoVendIvato)
                    VarPrezzoBaseInc = (artPrezzoVendCluster.PrezzoVendIvato < Articolo_PrezzoVendCluster.PrezzoVendIvato)

                    BizEtichetteCodaStampa.SetFlagEtichettaScaffale(articolo_Prezzi.ID, 0, False, False,
                                                                    False, False, VarPrezzoBaseDec, VarPrezzoBaseInc,
                                                                    False, Nothing, False)
                End If

            Next

        End Using

    End Sub

    ''' <summary>
    ''' Builds the fixed path of the single backup file for the price-policy screen, under a Tmp
    ''' folder in the application base directory. The folder is created when missing, so the
    ''' returned path always has an existing parent.
    ''' </summary>
    Public Function GetPrzVendArtBakFullFileName() As String

        Dim fileName As String

        fileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tmp")

        If Not IO.Directory.Exists(fileName) Then
            IO.Directory.CreateDirectory(fileName)
        End If

        fileName = IO.Path.Combine(fileName, "GestPoliticaPrzVendBak.xml")

        Return fileName

    End Function

    ''' <summary>
    ''' Returns Nothing when the backup file does not exist and also when ReadXml throws on it, so a
    ''' caller cannot tell the two cases apart.
    ''' </summary>
    Public Function GetPrzVendArtFromBackup() As DataSet

        Dim InfoGestPrzVendArtBak As DataSet = Nothing
        Dim BakFullFileName As String = GetPrzVendArtBakFullFileName()

        If IO.File.Exists(BakFullFileName) Then
            Try
                InfoGestPrzVendArtBak = New DataSet
                InfoGestPrzVendArtBak.ReadXml(BakFullFileName)
            Catch ex As Exception
                InfoGestPrzVendArtBak = Nothing
            End Try
        End If

        Return InfoGestPrzVendArtBak

    End Function

    ''' <summary>
    ''' Copies four editable values from the backup onto the current data: PrezzoVend, PercRicarico,
    ''' PercMargine and PrezzoVendIvatoNew. Main rows are matched by (IDArt, CodTipo, IDArtCodCassa)
    ''' and alternative rows by (CodPrezzo, IDArt, IDArtCodCassa). Rows present on only one side are
    ''' left alone, and a Nothing backup changes nothing. The current tables need primary keys in
    ''' exactly those column orders, and the backup needs the Info-AlternativePrices relation for
    ''' GetChildRows.
    ''' </summary>
    Public Sub RestoreInfoGestPrzVendArt(ByRef InfoGestPrzVendArt As DataSet, ByVal InfoGestPrzVendArtBak As DataSet)

        If InfoGestPrzVendArtBak IsNot Nothing Then

            Dim rowPrincipale, rowAlternative As DataRow

            For Each rowPrincipaleBak As DataRow In InfoGestPrzVendArtBak.Tables("Principale").Rows

                rowPrincipale = InfoGestPrzVendArt.Tables("Principale").Rows.Find({rowPrincipaleBak("IDArt"),
                                                                                  rowPrincipaleBak("CodTipo"),
                                                                                  rowPrincipaleBak("IDArtCodCassa")})
                If rowPrincipale IsNot Nothing Then

                    rowPrincipale("PrezzoVend") = rowPrincipaleBak("PrezzoVend")
                    rowPrincipale("PercRicarico") = rowPrincipaleBak("PercRicarico")
                    rowPrincipale("PercMargine") = rowPrincipaleBak("PercMargine")
                    rowPrincipale("PrezzoVendIvatoNew") = rowPrincipaleBak("PrezzoVendIvatoNew")

                    For Each rowAlternativeBak As DataRow In rowPrincipaleBak.GetChildRows("Info-AlternativePrices")

                        rowAlternative = InfoGestPrzVendArt.Tables("AlternativePrices").Rows.Find({rowAlternativeBak("CodPrezzo"),
                                                                                                  rowAlternativeBak("IDArt"),
                                                                                                  rowAlternativeBak("IDArtCodCassa")})
                        If rowAlternative IsNot Nothing Then

                            rowAlternative("PrezzoVend") = rowAlternativeBak("PrezzoVend")
                            rowAlternative("PercRicarico") = rowAlternativeBak("PercRicarico")
                            rowAlternative("PercMargine") = rowAlternativeBak("PercMargine")
                            rowAlternative("PrezzoVendIvatoNew") = rowAlternativeBak("PrezzoVendIvatoNew")

                        End If

                    Next

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Runs the stored procedure for supplier list prices in the cluster at Data and returns the
    ''' rows as a DataTable keyed on IDArt. Because the key is set after loading, IDArt must be
    ''' unique in the result, otherwise the assignment fails.
    ''' </summary>
    Private Function GetPrzListinoGestPrzVendArt(ByVal IDClusterPrezzi As Integer, ByVal IDFornitore As Integer, ByVal Data As Date) As DataTable

        Dim sp As New SqlDBStoredProc("uspGetPrzListinoGestPolitaPrzVendArt")

        sp.ParamNames = {"@IDClusterPrezzi", "@IDFornitore", "@Data"}
        sp.ParamValues = {IDClusterPrezzi, IDFornitore, Data}

        Dim db As New MSSqlServer
        Dim DT As New DataTable

        Using Conn As SqlClient.SqlConnection = db.OpenDBConn(_DBParams, 400, 120)

            ' Load reads the whole result while the connection is still open inside Using, so the
            ' returned table does not depend on the reader.
            Dim DRDR As SqlClient.SqlDataReader = db.ExecStoredProcedure(sp, Conn, MSSqlServer.ReturnValueType.SPDataReader, MSSqlServer.TIMEOUT_SEC)
            DT.Load(DRDR)
            DT.PrimaryKey = {DT.Columns("IDArt")}

        End Using

        Return DT

    End Function

    ''' <summary>
    ''' Same load-and-key pattern as GetPrzListinoGestPrzVendArt, with only the cluster as
    ''' parameter. GetInfoGestPrzVendArt uses it for CodTipoPrezzoAcq 1.
    ''' </summary>
    Private Function GetPrzAcqGestPrzVendArt(ByVal IDClusterPrezzi As Integer) As DataTable

        Dim sp As New SqlDBStoredProc("uspGetPrzAcqGestPolitaPrzVendArt")

        sp.ParamNames = {"@IDClusterPrezzi"}
        sp.ParamValues = {IDClusterPrezzi}

        Dim db As New MSSqlServer
        Dim DT As New DataTable

        Using Conn As SqlClient.SqlConnection = db.OpenDBConn(_DBParams, 400, 120)

            Dim DRDR As SqlClient.SqlDataReader = db.ExecStoredProcedure(sp, Conn, MSSqlServer.ReturnValueType.SPDataReader, MSSqlServer.TIMEOUT_SEC)
            DT.Load(DRDR)
            DT.PrimaryKey = {DT.Columns("IDArt")}

        End Using

        Return DT

    End Function

    ''' <summary>
    ''' Builds the working data for the price-policy screen. It loads purchase prices from the
    ''' source chosen by CodTipoPrezzoAcq and fetches the current cluster data for those articles.
    ''' Articles that need no attention are dropped. The rest get supplier details, the new purchase
    ''' price and its percentage change, plus either recomputed sale prices or recomputed
    ''' percentages. Principale changes are accepted before returning, and AlternativePrices changes
    ''' when alternatives are recalculated, so the computed values become the rows' original values.
    ''' Any CodTipoPrezzoAcq other than 1 or 2 throws.
    ''' </summary>
    Public Function GetInfoGestPrzVendArt(ByVal IDClusterPrezzi As Integer, ByVal IDFornitore As Integer, ByVal Data As Date, ByVal RicalcolaPrezziVendArt As Boolean,
                                          ByVal ManageAlternativePrices As Boolean, ByVal CodTipoPrezzoAcq As Short) As DataSet

        Dim SelAcqPrices As DataTable

        Select Case CodTipoPrezzoAcq
            Case 1
                ' PREZZO DI ACQUISTO DA ULTIMO DOCUMENTO
                SelAcqPrices = GetPrzAcqGestPrzVendArt(IDClusterPrezzi)
            Case 2
                ' PREZZO DI ACQUISTO DA LISTINO DEL FORNITORE IN DATA D'INIZIO NUOVI PREZZI
                SelAcqPrices = GetPrzListinoGestPrzVendArt(IDClusterPrezzi, IDFornitore, Data)
            Case Else
                Throw New Exception("Valore parametro CodTipoPrezzoAcq non valido")
        End Select

        Dim idArts() As String = {}
        Dim strIdArt As String
        Dim rowPrezziVendArt, rowPrezziAcq, rowPrezziAlt As DataRow
        Dim PrezzoAcq, NewPrezzoAcq, PrezzoVend, PercRicarico, AliquotaIVA As Decimal
        Dim DataUltimoAcqAssoluta As Date         ' DATA DI ULTIMO ACQUISTO NON DALLA DATA DI PARTENZA
        Dim NumPezzi As Integer

        For Each rowPrezziAcq In SelAcqPrices.Rows

            strIdArt = rowPrezziAcq("IDArt").ToString

            ' Collects distinct article ids as text, the form GetInfoGestionePrzVendArtDoc takes.
            ' Duplicates are skipped by a linear search, and an empty purchase table yields an
            ' empty array.
            If Array.IndexOf(Of String)(idArts, strIdArt) = -1 Then
                ReDim Preserve idArts(idArts.GetUpperBound(0) + 1)
                idArts(idArts.GetUpperBound(0)) = strIdArt
            End If

        Next

        Dim InfoGestPrzVendArt As DataSet

        Using BizPrezziVendClu As New ArtPrezziVendCluster(_DBParams)
            ' The rest of this method expects the returned DataSet to hold Principale,
            ' AlternativePrices and the Info-AlternativePrices relation between them.
            InfoGestPrzVendArt = BizPrezziVendClu.GetInfoGestionePrzVendArtDoc(IDClusterPrezzi, idArts, ManageAlternativePrices)
        End Using

        For Each rowPrezziAcq In SelAcqPrices.Rows

            ' Select returns an array, so removing a row from Principale inside this loop does not
            ' disturb the iteration.
            For Each rowPrezziVendArt In InfoGestPrzVendArt.Tables("Principale").Select(String.Concat(ArtPrezziVendCluster.FieldNames.IDArt, " = ", rowPrezziAcq("IDArt").ToString))

                DataUltimoAcqAssoluta = CDate(rowPrezziVendArt("DataUltimoAcqAssoluta"))
                NumPezzi = CInt(rowPrezziVendArt("NumPezzi"))
                NewPrezzoAcq = CDec(rowPrezziAcq("PrezzoAcq"))

                ' The new cost is multiplied by NumPezzi before it is compared with the row's
                ' PrezzoAcq, rounded to three decimals away from zero. For example, 0.41666 × 6 =
                ' 2.49996 becomes 2.500.
                If NumPezzi > 1 Then
                    NewPrezzoAcq = Math.Round(NewPrezzoAcq * NumPezzi, 3, MidpointRounding.AwayFromZero)
                End If

                PrezzoAcq = CDec(rowPrezziVendArt("PrezzoAcq"))

                PrezzoVend = CDec(rowPrezziVendArt("PrezzoVend"))

                ' A row whose article already has a sale price and whose purchase price is
                ' unchanged is removed. An article with a zero sale price stays even when its cost
                ' is unchanged.
                If PrezzoVend <> Decimal.Zero AndAlso NewPrezzoAcq = PrezzoAcq Then
                    ' NON ANCORA IMPLEMENTATA LA GESTIONE DEI PREZZI ALTERNATIVI PER LA MANCANZA DI UN RAPIDO CONFRONTO
                    ' TRA GLI STESSI
                    InfoGestPrzVendArt.Tables("Principale").Rows.Remove(rowPrezziVendArt)
                Else

                    ' Supplier data and description come from the purchase-source row and
                    ' overwrite what the cluster data held.
                    rowPrezziVendArt("AliquotaIVA") = rowPrezziAcq("AliquotaIVA")
                    rowPrezziVendArt("CodForn") = rowPrezziAcq("CodForn")
                    rowPrezziVendArt("DescrForn") = rowPrezziAcq("DescrForn")
                    rowPrezziVendArt("CodArtForn") = rowPrezziAcq("CodArtForn")
                    rowPrezziVendArt("DescrArt") = rowPrezziAcq("Descrizione")

                    rowPrezziVendArt("NewPrezzoAcq") = NewPrezzoAcq
                    ' Percentage change of cost, rounded to two decimals: 2.00 to 2.10 gives 5.00,
                    ' and 2.00 to 1.90 gives -5.00. An old cost of zero is reported as 100 instead
                    ' of being divided by.
                    If PrezzoAcq = Decimal.Zero Then
                        rowPrezziVendArt("PercDeltaPrezzoAcq") = 100D
                    Else
                        rowPrezziVendArt("PercDeltaPrezzoAcq") = Decimal.Round((((NewPrezzoAcq - PrezzoAcq) / PrezzoAcq) * 100), 2, MidpointRounding.AwayFromZero)
                    End If

                    ' With recalculation the markup is kept and the sale price follows the cost:
                    ' PrezzoVend = PiuPercentuale(new cost, markup), then the margin and the
                    ' VAT-inclusive proposal come from it. Without recalculation the sale prices
                    ' are kept, markup and margin are recomputed against the new cost, and
                    ' PrezzoVendIvatoNew is set to the current PrezzoVendIvato.
                    If RicalcolaPrezziVendArt Then

                        PercRicarico = CDec(rowPrezziVendArt("PercRicarico"))
                        AliquotaIVA = CDec(rowPrezziAcq("AliquotaIVA"))

                        PrezzoVend = PiuPercentuale(NewPrezzoAcq, PercRicarico)

                        rowPrezziVendArt("PrezzoVend") = PrezzoVend
                        rowPrezziVendArt("PercMargine") = CalcolaMargine(PrezzoVend, NewPrezzoAcq)
                        rowPrezziVendArt("PrezzoVendIvatoNew") = PiuIVA(PrezzoVend, AliquotaIVA)

                        If ManageAlternativePrices Then

                            ' AGGIORNO ANCHE I RELATIVI PREZZI ALTERNATIVI

                            For Each rowPrezziAlt In rowPrezziVendArt.GetChildRows("Info-AlternativePrices")

                                ' Alternative rows take the main row's VAT rate and new cost, but
                                ' each applies its own markup.
                                rowPrezziAlt("AliquotaIVA") = AliquotaIVA
                                rowPrezziAlt("NewPrezzoAcq") = NewPrezzoAcq

                                PercRicarico = CDec(rowPrezziAlt("PercRicarico"))

                                PrezzoVend = PiuPercentuale(NewPrezzoAcq, PercRicarico)

                                rowPrezziAlt("PrezzoVend") = PrezzoVend
                                rowPrezziAlt("PercMargine") = CalcolaMargine(PrezzoVend, NewPrezzoAcq)
                                rowPrezziAlt("PrezzoVendIvatoNew") = PiuIVA(PrezzoVend, AliquotaIVA)

                            Next

                            InfoGestPrzVendArt.Tables("AlternativePrices").AcceptChanges()

                        End If

                    Else

                        PrezzoVend = CDec(rowPrezziVendArt("PrezzoVend"))

                        rowPrezziVendArt("PercRicarico") = CalcolaRicarico(PrezzoVend, NewPrezzoAcq)
                        rowPrezziVendArt("PercMargine") = CalcolaMargine(PrezzoVend, NewPrezzoAcq)

                        rowPrezziVendArt("PrezzoVendIvatoNew") = CDec(rowPrezziVendArt("PrezzoVendIvato"))

                        If ManageAlternativePrices Then

                            ' AGGIORNO ANCHE I RELATIVI PREZZI ALTERNATIVI

                            For Each rowPrezziAlt In rowPrezziVendArt.GetChildRows("Info-AlternativePrices")

                                PrezzoVend = CDec(rowPrezziAlt("PrezzoVend"))
                                rowPrezziAlt("PercRicarico") = CalcolaRicarico(PrezzoVend, NewPrezzoAcq)
                                rowPrezziAlt("PercMargine") = CalcolaMargine(PrezzoVend, NewPrezzoAcq)

                                rowPrezziAlt("PrezzoVendIvatoNew") = CDec(rowPrezziAlt("PrezzoVendIvato"))
                            Next

                        End If

                    End If

                End If

            Next

        Next

        InfoGestPrzVendArt.Tables("Principale").AcceptChanges()

        Return InfoGestPrzVendArt

    End Function

    ''' <summary>
    ''' Saves the rows of the DataSet built by GetInfoGestPrzVendArt. For CodTipo 1 rows, the new
    ''' purchase price always goes into the cluster record. Unless SalvaSoloPrezzoAcq is set, the
    ''' base and alternative sale prices are saved as well, with cluster propagation, reopening,
    ''' shelf labels and group propagation. History entries follow for changed sale and purchase
    ''' prices, and Data dates the purchase history. CodTipo 2 rows update a cash code's price
    ''' instead.
    ''' </summary>
    Public Sub SalvaPrezziVendArt(ByVal Data As Date, ByVal InfoGestPrzVendArt As DataSet, ByVal IDPVLocale As Integer,
                                  ByVal IDClusterPrezziLocale As Integer, Optional ByVal SalvaSoloPrezzoAcq As Boolean = False,
                                  Optional ByVal PropagaPrezziVenditaTraCluster As Boolean = False)

        Dim rowPrezziVendArt, rowAlternative As DataRow
        Dim artPrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim artPrezzoVendCluster_Old As ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim artPrezzoVendClusterDest As ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim Articolo As Articoli.Articolo = Nothing
        Dim ArtCodiceCassa As ArtCodiciCassa.ArtCodiceCassa = Nothing
        Dim IDArt, IDClusterPrezzi As Integer
        Dim arrNewPrezziVend(), arrOldPrezziVend() As Decimal
        Dim InfoPrezzoAcqStorico As String
        Dim CostoAggVal, CostoAggPerc, ScontoVal, PrezzoAcqStorico As Decimal
        Dim ScontoPerc, ScontoMerce, CodArtForn As String
        Dim IDFornitore As Integer
        Dim Ventilazioni As Decimal
        Dim idClusterPrezziCollection As Collection(Of Integer)

        Using BizClusterPrezzi As New ClusterPrezzi(_DBParams)

            ' With propagation every cluster id is loaded; otherwise every id except the local
            ' cluster. The filter is raw text on the cluster-id field.
            If PropagaPrezziVenditaTraCluster Then
                idClusterPrezziCollection = BizClusterPrezzi.GetItemIDs()
            Else
                ' ESCLUDO IL CLUSTER PREZZI LOCALE
                idClusterPrezziCollection = BizClusterPrezzi.GetItemIDs(String.Concat(ArtPrezziVendCluster.FieldNames.IDClusterPrezzi, " <> ", IDClusterPrezziLocale))
            End If

        End Using

        Using BizArt As New Articoli(_DBParams),
            BizCodiciCassa As New ArtCodiciCassa(_DBParams),
            BizPrezziVendCluster As New ArtPrezziVendCluster(_DBParams),
            BizEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams)

            ' Rows are read by index. CodTipo 1 means a cluster price and 2 a cash-code price;
            ' rows with any other code are skipped, because the Select Case has no Else.
            For rowIndex As Integer = 0 To InfoGestPrzVendArt.Tables("Principale").Rows.Count - 1

                rowPrezziVendArt = InfoGestPrzVendArt.Tables("Principale").Rows(rowIndex)
                IDArt = CInt(rowPrezziVendArt("IDArt"))
                IDClusterPrezzi = CInt(rowPrezziVendArt("IDClusterPrezzi"))

                Select Case CInt(rowPrezziVendArt("CodTipo"))

                    Case 1 ' CODTIPO 1 = PREZZI VENDITA CLUSTER

                        ' The stored record for the row's article and cluster is read first, and
                        ' only the fields set below are changed. All other fields keep the values
                        ' read.
                        artPrezzoVendCluster = BizPrezziVendCluster.GetItem(IDArt, IDClusterPrezzi)
                        artPrezzoVendCluster_Old = artPrezzoVendCluster

                        artPrezzoVendCluster.PrezzoAcq = CDec(rowPrezziVendArt("NewPrezzoAcq"))

                        If Not SalvaSoloPrezzoAcq Then

                            artPrezzoVendCluster.PrezzoVend = CDec(rowPrezziVendArt("PrezzoVend"))
                            artPrezzoVendCluster.PrezzoVendIvato = CDec(rowPrezziVendArt("PrezzoVendIvatoNew"))

                            ' GESTIONE PREZZI VENDITA ALTERNATIVI
                            For Each rowAlternative In rowPrezziVendArt.GetChildRows("Info-AlternativePrices")
                                ' CodPrezzo 2 to 5 selects the alternative position. Other codes
                                ' are ignored.
                                Select Case CInt(rowAlternative("CodPrezzo"))
                                    Case 2
                                        artPrezzoVendCluster.PrezzoVend2 = CDec(rowAlternative("PrezzoVend"))
                                        artPrezzoVendCluster.PrezzoVendIvato2 = CDec(rowAlternative("PrezzoVendIvatoNew"))
                                    Case 3
                                        artPrezzoVendCluster.PrezzoVend3 = CDec(rowAlternative("PrezzoVend"))
                                        artPrezzoVendCluster.PrezzoVendIvato3 = CDec(rowAlternative("PrezzoVendIvatoNew"))
                                    Case 4
                                        artPrezzoVendCluster.PrezzoVend4 = CDec(rowAlternative("PrezzoVend"))
                                        artPrezzoVendCluster.PrezzoVendIvato4 = CDec(rowAlternative("PrezzoVendIvatoNew"))
                                    Case 5
                                        artPrezzoVendCluster.PrezzoVend5 = CDec(rowAlternative("PrezzoVend"))
                                        artPrezzoVendCluster.PrezzoVendIvato5 = CDec(rowAlternative("PrezzoVendIvatoNew"))
                                End Select
                            Next

                            ' Only the base net and VAT-inclusive prices are propagated;
                            ' alternative and purchase prices stay per cluster. With
                            ' PropagaPrezziVenditaTraCluster, every other cluster is overwritten.
                            ' Otherwise the loop covers every non-local cluster and fills only
                            ' those whose VAT-inclusive base price is still zero.
                            If PropagaPrezziVenditaTraCluster Then

                                ' SE PROPAGAZIONE TRA TUTTI I CLUSTER
                                For indexCluster As Integer = 0 To idClusterPrezziCollection.Count - 1

                                    If idClusterPrezziCollection(indexCluster) <> IDClusterPrezzi Then

                                        ' ESCLUSO CLUSTER VISUALIZZATO
                                        artPrezzoVendClusterDest = BizPrezziVendCluster.GetItem(IDArt, idClusterPrezziCollection(indexCluster))

                                        artPrezzoVendClusterDest.PrezzoVend = artPrezzoVendCluster.PrezzoVend
                                        artPrezzoVendClusterDest.PrezzoVendIvato = artPrezzoVendCluster.PrezzoVendIvato

                                        BizPrezziVendCluster.AddItem(artPrezzoVendClusterDest)

                                    Else

                                        ' DEVE ESSERE GIA' SALVATO ESPLICITAMENTE

                                    End If

                                Next

                            Else

                                If idClusterPrezziCollection.Count > 0 Then

                                    ' PROPAGAZIONE TRA TUTTI I CLUSTER CON PREZZO VENDITA IVA INCLUSA = 0
                                    For indexCluster As Integer = 0 To idClusterPrezziCollection.Count - 1

                                        artPrezzoVendClusterDest = BizPrezziVendCluster.GetItem(IDArt, idClusterPrezziCollection(indexCluster))

                                        If artPrezzoVendClusterDest.PrezzoVendIvato = Decimal.Zero Then

                                            artPrezzoVendClusterDest.PrezzoVend = artPrezzoVendCluster.PrezzoVend
                                            artPrezzoVendClusterDest.PrezzoVendIvato = artPrezzoVendCluster.PrezzoVendIvato

                                            BizPrezziVendCluster.AddItem(artPrezzoVendClusterDest)

                                        End If

                                    Next

                                End If

                            End If

                        End If

                        ' StatoAssortimento is set to 1 on every saved CodTipo 1 row, including
                        ' saves of the purchase price only.
                        artPrezzoVendCluster.StatoAssortimento = 1

                        BizPrezziVendCluster.AddItem(artPrezzoVendCluster)

                        ' VERIFICO E AGGIORNO LA DATA DI ULTIMA VARIAZIONE PREZZO BASE SULL'ARTICOLO
                        arrNewPrezziVend = {artPrezzoVendCluster.PrezzoVendIvato,
                                            artPrezzoVendCluster.PrezzoVendIvato2,
                                            artPrezzoVendCluster.PrezzoVendIvato3,
                                            artPrezzoVendCluster.PrezzoVendIvato4,
                                            artPrezzoVendCluster.PrezzoVendIvato5}
                        arrOldPrezziVend = {artPrezzoVendCluster_Old.PrezzoVendIvato,
                                            artPrezzoVendCluster_Old.PrezzoVendIvato2,
                                            artPrezzoVendCluster_Old.PrezzoVendIvato3,
                                            artPrezzoVendCluster_Old.PrezzoVendIvato4,
                                            artPrezzoVendCluster_Old.PrezzoVendIvato5}

                        ' Sale-price history is written with cause DocumentoAcquisto and no
                        ' tables, so only the database record is added.
                        If CheckVarPrzVend(arrNewPrezziVend, arrOldPrezziVend) Then
                            UpdStoricoPrzVend(IDClusterPrezzi, IDArt, ArtStoricoPrezziVend.Causale.DocumentoAcquisto, arrNewPrezziVend,
                                              Nothing, Nothing, Nothing)
                        End If

                        ' Purchase history is written only when the stored purchase price differs
                        ' from the one read for this row. Data, not the current time, dates the
                        ' record.
                        If artPrezzoVendCluster.PrezzoAcq <> artPrezzoVendCluster_Old.PrezzoAcq Then

                            ' VERIFICO E AGGIORNO LO STORICO PREZZI DI ACQUISTO

                            InfoPrezzoAcqStorico = rowPrezziVendArt("InfoPrezzoAcq").ToString.Trim

                            If String.IsNullOrEmpty(InfoPrezzoAcqStorico) Then

                                PrezzoAcqStorico = artPrezzoVendCluster.PrezzoAcq
                                CostoAggVal = Decimal.Zero
                                CostoAggPerc = Decimal.Zero
                                ScontoVal = Decimal.Zero
                                ScontoPerc = String.Empty
                                ScontoMerce = String.Empty
                                Ventilazioni = Decimal.Zero
                                IDFornitore = -1
                                CodArtForn = String.Empty

                            Else

                                ' Same pipe-separated layout as in UpdStoricoPrzAcq. Here,
                                ' though, field 7 is read as Ventilazioni; an empty supplier id
                                ' (field 8) means -1, as there.
                                Dim InfoPrezzoAcqSplitted() As String = InfoPrezzoAcqStorico.Split("|")

                                PrezzoAcqStorico = Decimal.Parse(InfoPrezzoAcqSplitted(0), NumberStyles.Any, CultureInfo.InvariantCulture)
                                CostoAggVal = Decimal.Parse(InfoPrezzoAcqSplitted(1), NumberStyles.Any, CultureInfo.InvariantCulture)
                                CostoAggPerc = Decimal.Parse(InfoPrezzoAcqSplitted(2), NumberStyles.Any, CultureInfo.InvariantCulture)
                                ScontoVal = Decimal.Parse(InfoPrezzoAcqSplitted(3), NumberStyles.Any, CultureInfo.InvariantCulture)
                                ScontoPerc = InfoPrezzoAcqSplitted(4)
                                ScontoMerce = InfoPrezzoAcqSplitted(5)
                                Ventilazioni = Decimal.Parse(InfoPrezzoAcqSplitted(7), NumberStyles.Any, CultureInfo.InvariantCulture)
                                IDFornitore = If(String.IsNullOrEmpty(InfoPrezzoAcqSplitted(8)), -1, Integer.Parse(InfoPrezzoAcqSplitted(8)))
                                CodArtForn = InfoPrezzoAcqSplitted(9).Trim()

                            End If

                            UpdStoricoPrzAcq(artPrezzoVendCluster.IDClusterPrezzi, artPrezzoVendCluster.IDArt, IDFornitore,
                                             CodArtForn, ArticoloStoricoPrezziAcq.Causale.DocumentoAcquisto, Data,
                                             PrezzoAcqStorico, CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, Ventilazioni,
                                             artPrezzoVendCluster.PrezzoAcq)

                        End If

                        If Not SalvaSoloPrezzoAcq Then

                            Articolo = BizArt.GetItem(artPrezzoVendCluster.IDArt)

                            ' A closed article is reopened only when its VAT-inclusive base price
                            ' changed. A change in positions 2 to 5 alone leaves it closed.
                            If Articolo.CodStato = Articolo_CodStato.Chiuso AndAlso
                                artPrezzoVendCluster.PrezzoVendIvato <> artPrezzoVendCluster_Old.PrezzoVendIvato Then
                                Articolo.CodStato = Articolo_CodStato.Aperto
                                BizArt.UpdItem(Articolo)
                            End If

                            ' Shelf labels are flagged only when a local point of sale exists
                            ' (IDPVLocale is not -1), the row belongs to the local cluster and the
                            ' base price moved. The two comparisons give the direction: 2.00 to
                            ' 1.80 sets the decrease flag.
                            If IDPVLocale <> -1 AndAlso
                                IDClusterPrezziLocale = IDClusterPrezzi AndAlso
                                artPrezzoVendCluster.PrezzoVendIvato <> artPrezzoVendCluster_Old.PrezzoVendIvato Then
                                ' VERIFICO E AGGIORNO SCAFFALI PER IL PUNTO VENDITA LOCALE
                                BizEtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo.ID, 0,
                                                                                False, False, False, False,
                                                                                artPrezzoVendCluster_Old.PrezzoVendIvato > artPrezzoVendCluster.PrezzoVendIvato,
                                                                                artPrezzoVendCluster_Old.PrezzoVendIvato < artPrezzoVendCluster.PrezzoVendIvato,
                                                                                False, Nothing, False)
                            End If

                        End If

                        ' PROPAGAZIONE PREZZI VENDITA CLUSTER A ARTICOLI NEL MEDESIMO GRUPPO
                        ' (a sale price: only when Articolo was read above for this row)
                        If Not SalvaSoloPrezzoAcq AndAlso Articolo.IDGruppoArt <> -1 Then
                            PropagaPrezziGruppoArticoli(Articolo.ID, Articolo.IDGruppoArt, artPrezzoVendCluster)
                        End If

                    ' CodTipo 2 rows price a cash code of the article. The new VAT-inclusive price
                    ' replaces the code's price and clears its value and percentage discounts.
                    ' Nothing is written when SalvaSoloPrezzoAcq is True.
                    Case 2 ' CODTIPO 2 = PREZZI CODICE CASSA

                        If Not SalvaSoloPrezzoAcq Then

                            Articolo = BizArt.GetItem(CInt(rowPrezziVendArt("IDArt")))
                            ArtCodiceCassa = BizCodiciCassa.GetItem(CInt(rowPrezziVendArt("IDArtCodCassa")))

                            ' The cash code's previous price goes into
                            ' artPrezzoVendCluster_Old.PrezzoVendIvato, so the label and status
                            ' checks below compare old and new as they do for cluster rows.
                            artPrezzoVendCluster_Old.PrezzoVendIvato = ArtCodiceCassa.Prezzo
                            ArtCodiceCassa.Prezzo = CDec(rowPrezziVendArt("PrezzoVendIvatoNew"))
                            ArtCodiceCassa.ScontoVal = Decimal.Zero
                            ArtCodiceCassa.ScontoPerc = Decimal.Zero

                            ' PER I CODICI CASSA CON PREZZO A ZERO SI SUPPONE NON COMMERCIABILI
                            ' NON DEVONO ESSERE VISUALIZZATI NEI PRODOTTI DA VENDERE
                            If ArtCodiceCassa.Prezzo > Decimal.Zero Then
                                BizCodiciCassa.UpdItem(ArtCodiceCassa)
                            End If

                            ' Unlike cluster rows, cash-code labels do not check the local
                            ' cluster. A local point of sale and a price change are enough.
                            If IDPVLocale <> -1 AndAlso ArtCodiceCassa.Prezzo <> artPrezzoVendCluster_Old.PrezzoVendIvato Then
                                ' VERIFICO E AGGIORNO SCAFFALI PER IL PUNTO VENDITA LOCALE
                                BizEtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo.ID, 0,
                                                                                False, False, False, False,
                                                                                artPrezzoVendCluster_Old.PrezzoVendIvato > ArtCodiceCassa.Prezzo,
                                                                                artPrezzoVendCluster_Old.PrezzoVendIvato < ArtCodiceCassa.Prezzo,
                                                                                False, Nothing, False)
                            End If

                            If Articolo.CodStato = Articolo_CodStato.Chiuso AndAlso ArtCodiceCassa.Prezzo <> artPrezzoVendCluster_Old.PrezzoVendIvato Then
                                Articolo.CodStato = Articolo_CodStato.Aperto
                                BizArt.UpdItem(Articolo)
                            End If

                        End If

                End Select


            Next

        End Using

    End Sub

    ''' <summary>
    ''' Recomputes one chosen price in every row of PrezziVend, in memory only. It takes the start
    ''' price selected by TipoPrezzoPartenza, adds or subtracts a percentage or an amount, and
    ''' rounds. The result goes to the destination position together with its VAT counterpart and
    ''' the markup and margin against the row's PrezzoAcq. The DataTable overload of
    ''' SalvaPrezziVendArt reads the same price columns.
    ''' </summary>
    Public Sub CalcolaPrezziVendita(ByRef PrezziVend As DataTable, ByVal TipoPrezzoPartenza As ArtPrezziVendCluster.CodTipoPrezzoPartenza,
                                    ByVal TipoPrezzoDestinazione As ArtPrezziVendCluster.CodTipoPrezzoDestinazione, ByVal TipoCalcolo As ArtPrezziVendCluster.CodTipoCalcolo,
                                    ByVal ValoreCalcolo As Decimal, ByVal TipoArrotondamento As ArtPrezziVendCluster.CodTipoArrotondamento)

        Dim newPrice, oldPrice, newAliquotaIVA, newPrezzoAcq, newPrezzoVend As Decimal

        For Each rowPrezzoVend As DataRow In PrezziVend.Rows

            ' IDENTIFICO IL PREZZO DA CUI PARTIRE
            Select Case TipoPrezzoPartenza
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoAcq
                    oldPrice = CDec(rowPrezzoVend("PrezzoAcq"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend
                    oldPrice = CDec(rowPrezzoVend("PrezzoVend"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato
                    oldPrice = CDec(rowPrezzoVend("PrezzoVendIvato"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend2
                    oldPrice = CDec(rowPrezzoVend("PrezzoVend2"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato2
                    oldPrice = CDec(rowPrezzoVend("PrezzoVendIvato2"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend3
                    oldPrice = CDec(rowPrezzoVend("PrezzoVend3"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato3
                    oldPrice = CDec(rowPrezzoVend("PrezzoVendIvato3"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend4
                    oldPrice = CDec(rowPrezzoVend("PrezzoVend4"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato4
                    oldPrice = CDec(rowPrezzoVend("PrezzoVendIvato4"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend5
                    oldPrice = CDec(rowPrezzoVend("PrezzoVend5"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato5
                    oldPrice = CDec(rowPrezzoVend("PrezzoVendIvato5"))
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendCons
                    oldPrice = CDec(rowPrezzoVend("PrezzoVendConsigliato"))
            End Select

            ' IDENTIFICO IL CALCOLO DA ESEGUIRE (AGGIUNGI = PER PERCENTUALE VALORE IN %)
            Select Case TipoCalcolo
                ' ValoreCalcolo is a percentage in the Perc cases and an amount in the Val cases.
                ' With ValoreCalcolo 10 and a start of 2.00: AggiungiPerc gives 2.20, SottraiPerc
                ' 1.80, AggiungiVal 12.00, SottraiVal -8.00.
                Case ArtPrezziVendCluster.CodTipoCalcolo.AggiungiPerc
                    newPrice = oldPrice + (oldPrice * ValoreCalcolo / 100)
                Case ArtPrezziVendCluster.CodTipoCalcolo.SottraiPerc
                    newPrice = oldPrice - (oldPrice * ValoreCalcolo / 100)
                Case ArtPrezziVendCluster.CodTipoCalcolo.AggiungiVal
                    newPrice = oldPrice + ValoreCalcolo
                Case ArtPrezziVendCluster.CodTipoCalcolo.SottraiVal
                    newPrice = oldPrice - ValoreCalcolo
            End Select

            ' EFFETTUO ARROTONDAMENTO
            Select Case TipoArrotondamento
                Case ArtPrezziVendCluster.CodTipoArrotondamento.DueDeimali
                    newPrice = Math.Round(newPrice, 2, MidpointRounding.AwayFromZero)
                Case ArtPrezziVendCluster.CodTipoArrotondamento.UnDecimale
                    newPrice = Math.Round(newPrice, 1, MidpointRounding.AwayFromZero)
                Case ArtPrezziVendCluster.CodTipoArrotondamento.UnitaSuperiore
                    If (newPrice - Math.Truncate(newPrice)) > Decimal.Zero Then
                        newPrice = Math.Truncate(newPrice) + 1
                    End If
                Case ArtPrezziVendCluster.CodTipoArrotondamento.UnitaInferiore
                    newPrice = Math.Truncate(newPrice)
            End Select

            ' VAT rate and purchase price are read from each row, so rows with different rates are
            ' converted correctly in one pass.
            newAliquotaIVA = CDec(rowPrezzoVend("AliquotaIVA"))
            newPrezzoAcq = CDec(rowPrezzoVend("PrezzoAcq"))

            ' VALORIZZO IL PREZZO IN BASE AL TIPO DI PREZZO DI VENDITA DA PROCESSARE
            Select Case TipoPrezzoDestinazione
                ' For a net destination the rounded value is the net price. The VAT-inclusive
                ' price comes from PiuIVA rather than from the rounding step, and markup and
                ' margin use the rounded net price directly.
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend
                    rowPrezzoVend("PercRicarico") = CalcolaRicarico(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PercMargine") = CalcolaMargine(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend") = newPrice
                    rowPrezzoVend("PrezzoVendIvato") = PiuIVA(newPrice, newAliquotaIVA)
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato
                    ' For VAT-inclusive destinations the rounded figure is the shelf price.
                    ' Markup and margin are computed on the price less VAT, which
                    ' newPrezzoVend holds here.
                    newPrezzoVend = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PercRicarico") = CalcolaRicarico(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PercMargine") = CalcolaMargine(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend") = newPrezzoVend
                    rowPrezzoVend("PrezzoVendIvato") = newPrice
                ' Positions 2 to 5 repeat the two patterns of the base position on their own
                ' numbered columns, including PercRicarico and PercMargine.
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend2
                    rowPrezzoVend("PercRicarico2") = CalcolaRicarico(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PercMargine2") = CalcolaMargine(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend2") = newPrice
                    rowPrezzoVend("PrezzoVendIvato2") = PiuIVA(newPrice, newAliquotaIVA)
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato2
                    newPrezzoVend = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PercRicarico2") = CalcolaRicarico(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PercMargine2") = CalcolaMargine(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend2") = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PrezzoVendIvato2") = newPrice
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend3
                    rowPrezzoVend("PercRicarico3") = CalcolaRicarico(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PercMargine3") = CalcolaMargine(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend3") = newPrice
                    rowPrezzoVend("PrezzoVendIvato3") = PiuIVA(newPrice, newAliquotaIVA)
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato3
                    newPrezzoVend = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PercRicarico3") = CalcolaRicarico(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PercMargine3") = CalcolaMargine(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend3") = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PrezzoVendIvato3") = newPrice
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend4
                    rowPrezzoVend("PercRicarico4") = CalcolaRicarico(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PercMargine4") = CalcolaMargine(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend4") = newPrice
                    rowPrezzoVend("PrezzoVendIvato4") = PiuIVA(newPrice, newAliquotaIVA)
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato4
                    newPrezzoVend = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PercRicarico4") = CalcolaRicarico(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PercMargine4") = CalcolaMargine(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend4") = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PrezzoVendIvato4") = newPrice
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend5
                    rowPrezzoVend("PercRicarico5") = CalcolaRicarico(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PercMargine5") = CalcolaMargine(newPrice, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend5") = newPrice
                    rowPrezzoVend("PrezzoVendIvato5") = PiuIVA(newPrice, newAliquotaIVA)
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato5
                    newPrezzoVend = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PercRicarico5") = CalcolaRicarico(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PercMargine5") = CalcolaMargine(newPrezzoVend, newPrezzoAcq)
                    rowPrezzoVend("PrezzoVend5") = MenoIVA(newPrice, newAliquotaIVA)
                    rowPrezzoVend("PrezzoVendIvato5") = newPrice
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Encodes every parameter of a calculation session in the backup file name, so the file-based
    ''' RestoreInfoGestPrzVendArt can recover them by splitting on '_'. A supplier of -1 is written
    ''' as 0, enums as their integer values, and ValoreCalcolo as its hundredths, truncated.
    ''' Example: cluster 3, no supplier, enum values 2, 1 and 0, ValoreCalcolo 12.345 and rounding 1
    ''' give 'GestPrzVendArtBak_3_0_2_1_0_1234_1_.xml'. The Tmp folder is created when missing.
    ''' </summary>
    Public Function GetPrzVendArtBakFullFileName(ByVal IDClusterPrezzi As Integer, ByVal IDForn As Integer,
                                                 ByVal TipoPrezzoPartenza As ArtPrezziVendCluster.CodTipoPrezzoPartenza, ByVal TipoPrezzoDestinazione As ArtPrezziVendCluster.CodTipoPrezzoDestinazione,
                                                 ByVal TipoCalcolo As ArtPrezziVendCluster.CodTipoCalcolo, ByVal ValoreCalcolo As Decimal,
                                                 ByVal TipoArrotondamento As ArtPrezziVendCluster.CodTipoArrotondamento) As String

        Dim fileName As String

        fileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tmp")

        If Not IO.Directory.Exists(fileName) Then
            IO.Directory.CreateDirectory(fileName)
        End If

        Dim bakFileName As String = String.Format("GestPrzVendArtBak_{0}_{1}_{2}_{3}_{4}_{5}_{6}_.xml", IDClusterPrezzi, If(IDForn = -1, 0, IDForn), TipoPrezzoPartenza.ToString("D"),
                                 TipoPrezzoDestinazione.ToString("D"), TipoCalcolo.ToString("D"), Math.Truncate(ValoreCalcolo * 100), TipoArrotondamento.ToString("D"))
        fileName = IO.Path.Combine(fileName, bakFileName)

        Return fileName

    End Function

    ''' <summary>
    ''' Reads a session file named by GetPrzVendArtBakFullFileName and returns its data and
    ''' parameters through the ByRef arguments. Name parts 1 to 7 are cluster, supplier (0 turns
    ''' back into -1), start type, destination type, calculation type, hundredths of ValoreCalcolo
    ''' and rounding type. So 1234 becomes 12.34, and digits beyond the second decimal at save time
    ''' are lost. Each IDArt in the Articolo_PrezzoVendCluster table is appended to IDArtsSel, which
    ''' must already exist and is not cleared first.
    ''' </summary>
    Public Sub RestoreInfoGestPrzVendArt(ByRef InfoGestPrezziVendArt As DataSet, ByVal BakFullFileName As String, ByRef IDClusterPrezzi As Integer, ByRef IDForn As Integer,
                                         ByRef IDArtsSel As Collection(Of Integer), ByRef TipoPrezzoPartenza As ArtPrezziVendCluster.CodTipoPrezzoPartenza,
                                         ByRef TipoPrezzoDestinazione As ArtPrezziVendCluster.CodTipoPrezzoDestinazione, ByRef TipoCalcolo As ArtPrezziVendCluster.CodTipoCalcolo,
                                         ByRef ValoreCalcolo As Decimal, ByRef TipoArrotondamento As ArtPrezziVendCluster.CodTipoArrotondamento)

        InfoGestPrezziVendArt = New DataSet
        InfoGestPrezziVendArt.ReadXml(BakFullFileName)

        Dim fileNameWM As String = IO.Path.GetFileNameWithoutExtension(BakFullFileName)
        ' The prefix contains no underscore. Index 0 is the prefix, 1 to 7 are the parameters, and
        ' the trailing '_' adds an empty last element.
        Dim fileNameSplitted() As String = fileNameWM.Split("_")

        IDClusterPrezzi = Integer.Parse(fileNameSplitted(1))
        IDForn = Integer.Parse(fileNameSplitted(2))

        If IDForn = 0 Then
            IDForn = -1
        End If

        TipoPrezzoPartenza = Short.Parse(fileNameSplitted(3))
        TipoPrezzoDestinazione = Short.Parse(fileNameSplitted(4))
        TipoCalcolo = Short.Parse(fileNameSplitted(5))
        ValoreCalcolo = Decimal.Parse(fileNameSplitted(6)) / 100
        TipoArrotondamento = Short.Parse(fileNameSplitted(7))

        Dim rowPrzVendCluster As DataRow
        Dim DTPrzVendCluster As DataTable = InfoGestPrezziVendArt.Tables("Articolo_PrezzoVendCluster")

        For indexRow As Integer = 0 To DTPrzVendCluster.Rows.Count - 1

            rowPrzVendCluster = DTPrzVendCluster.Rows(indexRow)
            IDArtsSel.Add(CInt(rowPrzVendCluster("IDArt")))

        Next

        DTPrzVendCluster = Nothing

    End Sub

    ''' <summary>
    ''' Loads the cluster price rows of the selected articles, sorted by description, into a new
    ''' DataSet under the table name Articolo_PrezzoVendCluster, the name the file-based
    ''' RestoreInfoGestPrzVendArt reads. The ids are joined with commas into one literal for
    ''' dbo.ufnMVParam inside an IN subquery. For ids {5, 9} the literal is '5,9'.
    ''' </summary>
    Public Function GetInfoGestPrzVendArt(ByVal IDClusterPrezzi As Integer, ByVal IDArtsSel As Collection(Of Integer)) As DataSet

        Dim ds As DataSet

        Using BizPrezziVendCluster As New ArtPrezziVendCluster(_DBParams)

            ' OTTENGO PREZZI ARTICOLI DA MODIFICARE

            Dim RowFilter As String = String.Format("{0} = {1} AND {2} IN (SELECT [param] FROM dbo.ufnMVParam('{3}',','))",
                                                    ArtPrezziVendCluster.FieldNames.IDClusterPrezzi, IDClusterPrezzi,
                                                    ArtPrezziVendCluster.FieldNames.IDArt, String.Join(Of Integer)(",", IDArtsSel))
            Dim DTPrezziVend As DataTable = BizPrezziVendCluster.ItemList(Nothing, RowFilter, ArtPrezziVendCluster.FieldNames.Descrizione)

            DTPrezziVend.TableName = "Articolo_PrezzoVendCluster"

            ds = New DataSet
            ds.Tables.Add(DTPrezziVend)

        End Using

        Return ds

    End Function

    ''' <summary>
    ''' Saves price rows such as those produced by CalcolaPrezziVendita. All five net and
    ''' VAT-inclusive prices of each row overwrite the cluster record, which is saved with
    ''' StatoAssortimento 1. The base prices are then copied to every non-local cluster whose
    ''' VAT-inclusive base price is zero, and history is written with cause ModificaManualeArticolo.
    ''' A closed article is reopened when its base price changed, local-cluster shelf labels are
    ''' flagged, and the record is copied to the article's group siblings. Purchase prices are not
    ''' touched.
    ''' </summary>
    Public Sub SalvaPrezziVendArt(ByVal PrezziVend As DataTable, ByVal IDPVLocale As Integer, ByVal IDClusterPrezziLocale As Integer)

        Dim rowPrezzoVend As DataRow
        Dim newPrezziVend(), oldPrezziVend() As Decimal
        Dim IDArt, IDClusterPrezzi As Integer
        Dim artPrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing
        Dim artPrezzoVendCluster_Old As ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing
        Dim artPrezzoVendClusterDest As ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing
        Dim idClusterPrezziCollection As Collection(Of Integer)
        Dim indexCluster As Integer

        ' RECUPERO TUTTI I CLUSTER PRESENTI TRANNE IL LOCALE
        Using BizClusterPrezzi As New ClusterPrezzi(_DBParams)
            ' The cluster list excludes only the local cluster, so the row's own cluster is also
            ' checked when it is not the local one.
            idClusterPrezziCollection = BizClusterPrezzi.GetItemIDs(String.Concat(ArtPrezziVendCluster.FieldNames.IDClusterPrezzi, " <> ", IDClusterPrezziLocale))
        End Using

        Using BizArt As New Articoli(_DBParams),
            BizPrezziVendCluster As New ArtPrezziVendCluster(_DBParams),
            BizEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams)

            Dim Articolo As Articoli.Articolo

            For Each rowPrezzoVend In PrezziVend.Rows

                IDArt = CInt(rowPrezzoVend("IDArt"))
                IDClusterPrezzi = CInt(rowPrezzoVend("IDClusterPrezzi"))

                artPrezzoVendCluster = BizPrezziVendCluster.GetItem(IDArt, IDClusterPrezzi)
                artPrezzoVendCluster_Old = artPrezzoVendCluster

                artPrezzoVendCluster.PrezzoVend = CDec(rowPrezzoVend("PrezzoVend"))
                artPrezzoVendCluster.PrezzoVendIvato = CDec(rowPrezzoVend("PrezzoVendIvato"))

                artPrezzoVendCluster.PrezzoVend2 = CDec(rowPrezzoVend("PrezzoVend2"))
                artPrezzoVendCluster.PrezzoVendIvato2 = CDec(rowPrezzoVend("PrezzoVendIvato2"))

                artPrezzoVendCluster.PrezzoVend3 = CDec(rowPrezzoVend("PrezzoVend3"))
                artPrezzoVendCluster.PrezzoVendIvato3 = CDec(rowPrezzoVend("PrezzoVendIvato3"))

                artPrezzoVendCluster.PrezzoVend4 = CDec(rowPrezzoVend("PrezzoVend4"))
                artPrezzoVendCluster.PrezzoVendIvato4 = CDec(rowPrezzoVend("PrezzoVendIvato4"))

                artPrezzoVendCluster.PrezzoVend5 = CDec(rowPrezzoVend("PrezzoVend5"))
                artPrezzoVendCluster.PrezzoVendIvato5 = CDec(rowPrezzoVend("PrezzoVendIvato5"))

                artPrezzoVendCluster.StatoAssortimento = 1

                BizPrezziVendCluster.AddItem(artPrezzoVendCluster)

                ' PROPAGAZIONE A TUTTI I CLUSTERS DESTINAZIONE SE NO PREZZO INSERITO

                If idClusterPrezziCollection.Count > 0 Then

                    For indexCluster = 0 To idClusterPrezziCollection.Count - 1

                        artPrezzoVendClusterDest = BizPrezziVendCluster.GetItem(IDArt, idClusterPrezziCollection(indexCluster))

                        If artPrezzoVendClusterDest.PrezzoVendIvato = Decimal.Zero Then

                            artPrezzoVendClusterDest.PrezzoVend = artPrezzoVendCluster.PrezzoVend
                            artPrezzoVendClusterDest.PrezzoVendIvato = artPrezzoVendCluster.PrezzoVendIvato

                            BizPrezziVendCluster.AddItem(artPrezzoVendClusterDest)

                        End If

                    Next

                End If

                ' VERIFICO E AGGIORNO LA DATA DI ULTIMA VARIAZIONE PREZZO BASE SULL'ARTICOLO

                newPrezziVend = {artPrezzoVendCluster.PrezzoVendIvato,
                                 artPrezzoVendCluster.PrezzoVendIvato2,
                                 artPrezzoVendCluster.PrezzoVendIvato3,
                                 artPrezzoVendCluster.PrezzoVendIvato4,
                                 artPrezzoVendCluster.PrezzoVendIvato5}
                oldPrezziVend = {artPrezzoVendCluster_Old.PrezzoVendIvato,
                                 artPrezzoVendCluster_Old.PrezzoVendIvato2,
                                 artPrezzoVendCluster_Old.PrezzoVendIvato3,
                                 artPrezzoVendCluster_Old.PrezzoVendIvato4,
                                 artPrezzoVendCluster_Old.PrezzoVendIvato5}

                ' CheckVarPrzVend decides whether the ModificaManualeArticolo history entry is
                ' written; only the database record is added.
                If CheckVarPrzVend(newPrezziVend, oldPrezziVend) Then
                    UpdStoricoPrzVend(IDClusterPrezzi, IDArt, ArtStoricoPrezziVend.Causale.ModificaManualeArticolo,
                                      newPrezziVend, Nothing, Nothing, Nothing)
                End If

                Articolo = BizArt.GetItem(artPrezzoVendCluster.IDArt)

                If Articolo.CodStato = Articolo_CodStato.Chiuso AndAlso artPrezzoVendCluster.PrezzoVendIvato <> artPrezzoVendCluster_Old.PrezzoVendIvato Then
                    Articolo.CodStato = Articolo_CodStato.Aperto
                    BizArt.UpdItem(Articolo)
                End If

                ' VERIFICO E AGGIORNO SCAFFALI PER IL PUNTO VENDITA LOCALE
                If IDPVLocale <> -1 AndAlso IDClusterPrezziLocale = IDClusterPrezzi AndAlso artPrezzoVendCluster.PrezzoVendIvato <> artPrezzoVendCluster_Old.PrezzoVendIvato Then
                    BizEtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo.ID, 0,
                                                                    False, False, False, False,
                                                                    artPrezzoVendCluster_Old.PrezzoVendIvato > artPrezzoVendCluster.PrezzoVendIvato,
                                                                    artPrezzoVendCluster_Old.PrezzoVendIvato < artPrezzoVendCluster.PrezzoVendIvato,
                                                                    False, Nothing, False)
                End If

                ' PROPAGAZIONE PREZZI VENDITA CLUSTER A ARTICOLI NEL MEDESIMO GRUPPO
                If Articolo.IDGruppoArt <> -1 Then
                    PropagaPrezziGruppoArticoli(Articolo.ID, Articolo.IDGruppoArt, artPrezzoVendCluster)
                End If

            Next

        End Using

    End Sub

End Class
