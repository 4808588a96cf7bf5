''' <summary> What an order form does to fill an order: new header, rows committed one by one </summary>
Public Module OrdineTestBase

    ''' <summary> A new order of the type for the account, dated today, with warehouse 1 and document type 1 </summary>
    Public Sub NuovoOrdine(ByVal oEnt As CLEORGSOR, ByVal strTipork As String, ByVal lConto As Integer)
        oEnt.ApriOrdine("PROVA", True, strTipork, Today.Year, " ", 0, Nothing)
        With oEnt.dttET.Rows(0)
            .Item("et_conto") = lConto
            .Item("et_datdoc") = Today
            .Item("et_datcons") = Today
            .Item("et_tipobf") = 1
            .Item("et_magaz") = 1
        End With
    End Sub

    ''' <summary> Adds a row with article, quantity and price, committed through RecordSalva </summary>
    Public Function AggiungiRiga(ByVal oEnt As CLEORGSOR, ByVal strCodart As String, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal) As DataRow
        Dim dtr As DataRow = oEnt.dttEC.NewRow
        oEnt.dttEC.Rows.Add(dtr)
        dtr("ec_codart") = strCodart
        dtr("ec_quant") = dQuant
        dtr("ec_prezzo") = dPrezzo
        dtr("ec_valore") = dQuant * dPrezzo
        dtr("ec_datcons") = Today
        oEnt.RecordSalva(oEnt.dttEC.Rows.IndexOf(dtr), False, Nothing)
        Return dtr
    End Function

    Public Function Apri(ByVal oEnt As CLEORGSOR, ByVal strTipork As String, ByVal lNumord As Integer) As Boolean
        Return oEnt.ApriOrdine("PROVA", False, strTipork, Today.Year, " ", lNumord, Nothing)
    End Function

    Public Function Numero(ByVal oEnt As CLEORGSOR) As Integer
        Return CInt(oEnt.dttET.Rows(0)("et_numdoc"))
    End Function
End Module
