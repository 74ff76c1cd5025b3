Namespace Global.Sydadex.Base

    ''' <summary>
    ''' The coded values stored in the database. Where the code fixes a number (SQL literals,
    ''' comments, "D" formats compared with stored codes) the member carries it; a value that
    ''' callers spell two ways has both spellings with the same number.
    ''' </summary>
    Public NotInheritable Class Enumerati

        ''' <summary>Article state for the POS and the scales (smallint). 0 is the settled state
        ''' that uspSetArticleStatus checks with @CheckCodStatoZero.</summary>
        Public Enum Articolo_CodStato As Short
            Chiuso = 0
            OK = 0
            Nuovo = 1
            In_TBC = 2
            Aperto = 3
        End Enum

        Public Enum Articolo_TipoVend As Short
            Pezzo = 1
            ProdottoFinito = 2
        End Enum

        Public Enum Articolo_HoReCaTipoArt As Short
            Nessuno = 0
            Variante = 1
        End Enum

        Public Enum ArtStoricoLotti_Tipo As Short
            Nessuno = 0
        End Enum

        Public Enum ArtStoricoLotti_TipoDoc As Short
            DocAcq = 1
            DocTraf = 2
        End Enum

        ''' <summary>EAN = 1 (the EAN sequence's CodTipo = 1); PLUNegozio 3, Altro 4, EANCartone 5,
        ''' NegozioOut 6 as the comment in ArtCodiciCassa.GetLastItemID gives them.</summary>
        Public Enum ArtCodiceCassa_Tipo As Short
            NonDefinito = 0
            EAN = 1
            PLUBase = 2
            PLUNegozio = 3
            Altro = 4
            EANCartone = 5
            NegozioOut = 6
            TicketFid = 7
        End Enum

        ''' <summary>NonDefinito has no description row.</summary>
        Public Enum ArtCodiceCassa_Stato As Short
            NonDefinito = 0
            Attivo = 1
        End Enum

        Public Enum ArtCodiceCassa_CheckItemResult
            CodiceValido = 0
            CodiceVuoto = 1
            CodiceNonValido = 2
            FormatoCodiceNonValido = 3
            CheckDigitNonValido = 4
            PrefissoPLUNegozioNonValido = 5
            LunghezzaPLUNegozioNonValida = 6
            LunghezzaPLUBaseNonValida = 7
            CostoPuntiNonDefinito = 8
            RaccoltaFidNonDefinita = 9
            CategoriaTesseraFidNonDefinita = 10
        End Enum

        ''' <summary>0 is the state with no description row.</summary>
        Public Enum ArtCodiceBilancia_Stato As Short
            NonDefinito = 0
        End Enum

        ''' <summary>The scale code type (CodTipo); the callers name only NonDefinito.</summary>
        Public Enum ArtCodiceBilancia_Tipo As Short
            NonDefinito = 0
        End Enum

        ''' <summary>Art/Articolo = 2 and GruppoArt/GruppoArticolo = 3, as the SQL literals in the
        ''' offer lists of ArtCodiciCassa and ArtPrezziVendCluster fix them.</summary>
        Public Enum OffertaDettaglio_CodTipoEntitaAnag As Short
            Art = 2
            Articolo = 2
            GruppoArt = 3
            GruppoArticolo = 3
        End Enum

        Public Enum OffertaTestata_Stato As Short
            InLavorazione = 1
            Confermata = 2
            InVigore = 3
        End Enum

        Public Enum ArtFornPrezzoListino_Tipo As Short
            Listino = 1
            SellIn = 2
        End Enum

        Public Enum ComponentiDiBa_Tipo As Short
            NonDefinito = 0
        End Enum

        ''' <summary>The stock columns of ArtPuntoVenditaMovimenti.ItemList count 2 as always
        ''' incoming (1, 5, 7, 8, 11 outgoing; 4, 6 by the sign of the quantity).</summary>
        Public Enum ArtPuntoVenditaMovimento_Tipo As Short
            InventarioEntrata = 2
        End Enum

    End Class

End Namespace
