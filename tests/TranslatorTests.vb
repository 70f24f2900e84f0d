Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.DataTypes
Imports Translators

Namespace Tests

    ''' <summary>The translators that no service calls map each field as written, both ways.</summary>
    <TestFixture()> _
    Public Class TranslatorTests

        ''' <summary>
        ''' Each block builds a value, translates it one way and checks the fields, then translates
        ''' it back and checks what survives; fields that are not carried back are expected at their
        ''' defaults.
        ''' </summary>
        <Test()> _
        Public Sub UncalledTranslatorsMapTheirFieldsBothWays()
            Dim container As New Container With {.Container = "C1", .Vessel = "V", .Store = "S", .Eta_date = #1/2/2026#, .Status = "OPEN", .Destination = "PER"}
            Dim x02Container As x02_container = New TranslateBetweenContainerAndx02_container().TranslateContainerTox02_container(container)
            ' The date is compared in the form ToString gives under the current culture, which is
            ' how String.Join renders it.
            Assert.AreEqual("C1|V|S|OPEN|PER|" & #1/2/2026#.ToString, String.Join("|", x02Container.container, x02Container.vessel, x02Container.store, x02Container.status, x02Container.destination, x02Container.eta_date))
            container = New TranslateBetweenContainerAndx02_container().Translatex02_containerToContainer(x02Container)
            ' Eta_date comes back as Date.MinValue, so only the forward translation carries the
            ' date.
            Assert.AreEqual("C1|V|S|OPEN|PER|" & Date.MinValue.ToString, String.Join("|", container.Container, container.Vessel, container.Store, container.Status, container.Destination, container.Eta_date))

            Dim response As New DBResponse With {.ResponseCode = "1", .ResponseDescription = "2", .FailedRecommendation = "3", .FailedKey_ID = "4"}
            ' The response is translated there and back in one expression, and all four fields
            ' survive.
            response = New TranslateBetweenDBResponseAndweb_DBresponse_log().Translateweb_DBresponse_logToDBResponse(New TranslateBetweenDBResponseAndweb_DBresponse_log().TranslateDBResponseToweb_DBresponse_log(response))
            Assert.AreEqual("1|2|3|4", String.Join("|", response.ResponseCode, response.ResponseDescription, response.FailedRecommendation, response.FailedKey_ID))

            Dim fabric As New FabricData With {.CoverColour = "RED", .CoverName = "VELVET", .CoverCode = "ZX1", .Range = "R", .Material = "M", .FibreContent = "F", .BaseFibreContent = "B", .PileFibreContent = "P", .CareCode = "C"}
            Dim x02Fabric As x02_fabric = New TranslateBetweenFabricDataAndx02_fabric().TranslateFabricDataTox02_fabric(fabric)
            ' The fabric fields map to columns out of sequence: FibreContent to comp1,
            ' BaseFibreContent to comp3, CareCode to comp4 and PileFibreContent to comp5, while
            ' CoverCode goes to product.
            Assert.AreEqual("RED|VELVET|ZX1|R|M|F|B|P|C", String.Join("|", x02Fabric.colour, x02Fabric.name, x02Fabric.product, x02Fabric.range, x02Fabric.material, x02Fabric.comp1, x02Fabric.comp3, x02Fabric.comp5, x02Fabric.comp4))
            fabric = New TranslateBetweenFabricDataAndx02_fabric().Translatex02_fabricToFabricData(x02Fabric)
            Assert.AreEqual("RED|VELVET|ZX1|R|M|F|B|P|C", String.Join("|", fabric.CoverColour, fabric.CoverName, fabric.CoverCode, fabric.Range, fabric.Material, fabric.FibreContent, fabric.BaseFibreContent, fabric.PileFibreContent, fabric.CareCode))

            Dim token As New LoginToken With {.Login = "L", .Password = "P", .Ip_address = "I", .Host_name = "H", .Public_key = "K"}
            token = New TranslateBetweenLoginTokenAndweb_login_token_log().Translateweb_login_token_logToLoginToken(New TranslateBetweenLoginTokenAndweb_login_token_log().TranslateLoginTokenToweb_login_token_log(token))
            ' All five token fields, the password included, are expected to survive the round
            ' trip.
            Assert.AreEqual("L|P|I|H|K", String.Join("|", token.Login, token.Password, token.Ip_address, token.Host_name, token.Public_key))

            ' The constructor takes bill item, cost each, inv line, invoice, qty required and raw
            ' material in that order, as the expected entity fields show: 3, 1.5, 2, J1, 4, RAW.
            Dim bill As New MobileObill(3, 1.5, 2, "J1", 4, "RAW")
            Dim entityBill As obill = New TranslateBetweenMobileObillAndobill().TranslateMobileObillToobill(bill)
            Assert.AreEqual("J1|2|3|RAW|4|1.5", String.Join("|", entityBill.invoice, entityBill.inv_line, entityBill.bill_item, entityBill.raw_material, entityBill.qty_required, entityBill.cost_each))
            bill = New TranslateBetweenMobileObillAndobill().TranslateobillToMobileObill(entityBill)
            ' Bill_item comes back as 0, so the reverse translation does not carry it, while
            ' invoice and raw material do.
            Assert.AreEqual("J1|RAW|0", String.Join("|", bill.Invoice, bill.Raw_material, bill.Bill_item))

            Dim line As New MobileOlineitems(2.5, "D", 3, "J1", "K", "P", 4)
            Dim entityLine As olineitems = New TranslateBetweenMobileOlineitemsAndolineitems().TranslateMobileOlineitemsToolineitems(line)
            Assert.AreEqual("D|J1|3|P|4|2.5|K", String.Join("|", entityLine.debtor, entityLine.invoice, entityLine.inv_line, entityLine.product, entityLine.qty_ordered, entityLine.cost, entityLine.komment))
            line = New TranslateBetweenMobileOlineitemsAndolineitems().TranslateolineitemsToMobileOlineitems(entityLine)
            ' Inv_line comes back as 0 after the reverse translation, while the four text fields
            ' survive.
            Assert.AreEqual("D|J1|P|K|0", String.Join("|", line.Debtor, line.Invoice, line.Product, line.Komment, line.Inv_line))

            Dim warranty As New Warranty With {.address = "A", .city = "C", .city_purchase = "CP", .country = "AU", .date_submit = #1/2/2026#}
            Dim entityWarranty As web_warranty = New TranslateBetweenWarrantyAndweb_warranty().TranslateWarrantyToweb_warranty(warranty)
            ' The submit date is carried forward; the reverse check covers only the four text
            ' fields.
            Assert.AreEqual("A|C|CP|AU|" & #1/2/2026#.ToString, String.Join("|", entityWarranty.address, entityWarranty.city, entityWarranty.city_purchase, entityWarranty.country, entityWarranty.date_submit))
            warranty = New TranslateBetweenWarrantyAndweb_warranty().Translateweb_warrantyToWarranty(entityWarranty)
            Assert.AreEqual("A|C|CP|AU", String.Join("|", warranty.address, warranty.city, warranty.city_purchase, warranty.country))
        End Sub

    End Class

End Namespace
