Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts

Namespace Tests

    <TestFixture()> _
    Public Class ProductAndFabricTests

        ''' <summary>
        ''' Joins every compared field with "|" so that one string equality checks a whole record;
        ''' empty fields show as adjacent bars, as in "Leg|R1|LEG|||LEG|4".
        ''' </summary>
        Private Shared Function Describe(ByVal p As ProductData) As String
            Return String.Join("|", p.Product, p.ProductCode, p.Style, p.SuppProdCode, p.SuppProdDescription, p.SuppStyle, p.NoOfPacks)
        End Function

        Private Shared Function Describe(ByVal f As FabricData) As String
            Return String.Join("|", f.CoverDescription, f.CoverCode, f.CoverName, f.CoverColour, f.Range, f.Material, f.CareCode, f.CareType, f.BaseFibreContent, f.PileFibreContent)
        End Function

        <SetUp()> _
        Public Sub Rows()
            TestDatabase.Clear()
            TestDatabase.Exec("insert into oproduct values ('P1', 'Sofa', 'SOFA', 2), ('P2', 'Table', 'TABLE', 1), ('R1', 'Leg', 'LEG', 4), ('ZX100', 'VELVET RED', 'VR', 1), ('ZY200', 'SUEDE BLUE', 'SB', 1)")
            ' SC9, the supply of P2, carries Y in its fifth column where SC1 has N; only the
            ' creditor query below drops it.
            TestDatabase.Exec("insert into isupplier values ('SC1', 'Supp sofa', 'P1', 1.5, 'N', '1PRE'), ('SC9', 'Old', 'P2', 1, 'Y', '1PRE')")
            TestDatabase.Exec("insert into istock values ('P1', 20, 'Y'), ('P2', 5, 'N')")
            ' P1 is built from R1, which makes R1 a component of any order holding P1.
            TestDatabase.Exec("insert into ibill (product, raw_material, qty_required) values ('P1', 'R1', 4)")
            ' Both S1 lines are dated three days before today through @p1, while the S2 line keeps
            ' a fixed old date, giving the creditor query rows both inside and outside its window.
            TestDatabase.Exec("insert into polineitems (shipping_ref, line_no, product, qty_supplied, notes, credtr, order_date) values " & _
                              "('S1', 1, 'P1', 1, 'VELVET RED', '1PRE', @p1), ('S1', 2, 'P2', 1, 'SUEDE BLUE', '1PRE', @p1), ('S2', 1, 'P2', 1, 'VELVET RED', '1PRE', '2000-01-01 00:00:00')", Today.AddDays(-3))
            TestDatabase.Exec("insert into x02_fabric values ('ZX100', 'VELVET', 'RED', 'POLY', 'LUX'), ('ZY200', 'SUEDE', 'BLUE', 'NUBUCK', 'ECO')")
            ' The first spec key equals the cover name VELVET, but the second is 'SUEDE X' against
            ' cover name SUEDE, and its care data is still expected, so the match is not plain
            ' equality. Fibres flagged Y are listed as NAME(pc%) plus a space, so COTTON at 60
            ' gives "COTTON(60%) ", and the unflagged base_2 adds nothing.
            TestDatabase.Exec("insert into x02_fabspec (product, care_label, type, care_type, base_1, b_nm1, pcb1, base_2, pile_1, name_1, pc_1, pile_2, name_2, pc_2) values " & _
                              "('VELVET', 'CL1', 'WOVEN', 'DRY', 'Y', 'COTTON', 60, '', 'Y', 'POLY', 30, 'Y', 'SILK', 10), ('SUEDE X', 'CL2', 'KNIT', 'WET', '', '', 0, '', 'Y', 'WOOL', 100, '', '', 0)")
        End Sub

        <Test()> _
        Public Sub GetProductDataByShippingRefGivesProductsThenTheirComponents()
            ' S1 holds P1 and P2, and P1's component R1 adds a third entry.
            Dim products As ProductDataCollection = New Cylatia.Web.SCWS.ServiceImplementation.ProductData().GetProductDataByShippingRef(New ProductDataRequest With {.ShippingReference = "S1"}).ProductUpdate
            Assert.AreEqual(3, products.Count)
            ' The two ordered products may come in either order, but the component must come last;
            ' it has no supply, so its supplier fields are empty.
            CollectionAssert.AreEquivalent(New String() {"Sofa|P1|SOFA|SC1|Supp sofa|SOFA|2", "Table|P2|TABLE|SC9|Old|TABLE|1"}, New String() {Describe(products(0)), Describe(products(1))})
            Assert.AreEqual("Leg|R1|LEG|||LEG|4", Describe(products(2)))
        End Sub

        <Test()> _
        Public Sub GetProductDataByCredtrMapsTheCreditorAndDropsObsoleteSupplies()
            ' The request's creditor code differs from the 1PRE stored on the rows, yet P1 and its
            ' component R1 are expected, so the service must translate the code; P2 is absent
            ' because its only supply is flagged Y.
            Dim products As ProductDataCollection = New Cylatia.Web.SCWS.ServiceImplementation.ProductData().GetProductDataByCredtr(New ProductDataRequest With {.Credtr = "PREMIER"}).ProductUpdate
            Assert.AreEqual(New String() {"Sofa|P1|SOFA|SC1|Supp sofa|SOFA|2", "Leg|R1|LEG|||LEG|4"}, New String() {Describe(products(0)), Describe(products(1))})
            Assert.AreEqual(2, products.Count)
            ' A creditor code that matches no rows yields an empty collection rather than an
            ' error.
            Assert.AreEqual(0, New Cylatia.Web.SCWS.ServiceImplementation.ProductData().GetProductDataByCredtr(New ProductDataRequest With {.Credtr = "SUPERB"}).ProductUpdate.Count)
        End Sub

        <Test()> _
        Public Sub GetByShipRefGivesTheCoverAndItsCareAndFibres()
            Dim fabrics As FabricDataCollection = New Cylatia.Web.SCWS.ServiceImplementation.FabricData().GetByShipRef(New FabricDataRequest With {.ShippingRef = "S1"}).FabricData
            Dim found As New List(Of String)
            For Each f As FabricData In fabrics
                found.Add(Describe(f))
            Next
            ' Each cover of S1 is expected exactly once; SUEDE has no flagged base fibre, which
            ' leaves an empty field between WET and its pile list.
            CollectionAssert.AreEquivalent(New String() { _
                "VELVET RED|ZX100|VELVET|RED|LUX|WOVEN|CL1|DRY|COTTON(60%) |POLY(30%) SILK(10%) ", _
                "SUEDE BLUE|ZY200|SUEDE|BLUE|ECO|KNIT|CL2|WET||WOOL(100%) "}, found)
        End Sub

        <Test()> _
        Public Sub GetByCredtrTakesTheCreditorsOrdersOfTheLastYear()
            ' This query takes the creditor from the login name, not from a Credtr field.
            Dim request As New FabricDataRequest With {.LoginToken = New LoginToken With {.Login = "PREMIER"}}
            Dim fabrics As FabricDataCollection = New Cylatia.Web.SCWS.ServiceImplementation.FabricData().GetByCredtr(request).FabricData
            Dim found As New List(Of String)
            For Each f As FabricData In fabrics
                found.Add(Describe(f))
            Next
            CollectionAssert.AreEquivalent(New String() { _
                "VELVET RED|ZX100|VELVET|RED|LUX|WOVEN|CL1|DRY|COTTON(60%) |POLY(30%) SILK(10%) ", _
                "SUEDE BLUE|ZY200|SUEDE|BLUE|ECO|KNIT|CL2|WET||WOOL(100%) "}, found)
        End Sub

    End Class

End Namespace
