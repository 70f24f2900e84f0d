Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Codes = Cylatia.Web.SCWS.ServiceContracts.WarehouseQueryMessage.warehouseResultcodes

Namespace Tests

    ''' <summary>
    ''' Tests of the warehouse service: queries by barcode or serial, location moves, stock takes,
    ''' lists, and loading onto truck runs and containers. The setup gives serial S12345 two
    ''' barcodes and on-hand stock in two years, and ties it to job J00001 of debtor D1.
    ''' </summary>
    <TestFixture()> _
    Public Class WarehouseGunTests

        <SetUp()> _
        Public Sub Rows()
            ' Clearing first means every test sees only these rows plus what it inserts itself.
            TestDatabase.Clear()
            ' iuser_info holds year 2026 and period 12, the same pair as the current on-hand rows;
            ' the tests expect the 2025 row of the same serial to stay untouched.
            TestDatabase.Exec("insert into iuser_info values (2026, 12)")
            ' Both barcodes belong to serial S12345 through the invoice column, with items A1 and
            ' A2, materials MAT1 and MAT2, and two packs each.
            TestDatabase.Exec("insert into x02_cont_load (barcode, invoice, acode, mcode, material, location, line, no_of_packs, debtor) values " & _
                              "('12345601001', 'S12345', 'A1', 'M1', 'MAT1', 'STORE', 1, 2, 'D1'), ('12345601002', 'S12345', 'A2', 'M2', 'MAT2', 'STORE', 2, 2, 'D1')")
            ' S12345 has a current row (3 on hand, 1 committed, at WH01 BAY01) and an older-year
            ' row; S99999 has stock but no barcodes, so it exercises the serial-only paths.
            TestDatabase.Exec("insert into ion_hand values ('S12345', 'A1', 2026, 12, 'Sofa', 3, 1, 'WH01 BAY01', 'F'), ('S12345', 'A1', 2025, 12, 'Old year', 9, 9, 'X', 'F'), " & _
                              "('S99999', 'A5', 2026, 12, 'Chair', 1, 0, 'WH02 BAY02', 'F')")
            ' This row links serial S12345 to job J00001 and debtor D1.
            TestDatabase.Exec("insert into olineitems (invoice, debtor, shipment_serial, inv_date) values ('J00001', 'D1', 'S12345', '2026-11-01 00:00:00')")
            ' The job starts at order status 40 in store AUSPER; the carrier text is stored whole
            ' in truck loads, and only in part as the run's third carrier.
            TestDatabase.Exec("insert into oinvoices (invoice, debtor, order_status, carrier, store) values ('J00001', 'D1', '40', '0123456789CARRIER3', 'AUSPER')")
            TestDatabase.Exec("insert into oproduct values ('A1', 'Sofa arm', 'ARM', 1), ('A5', 'Chair', 'CHAIR', 1)")
        End Sub

        ''' <summary>
        ''' A query with a fixed login and an empty barcode; callers set the action and location
        ''' afterwards.
        ''' </summary>
        Private Shared Function Message(ByVal serial As String) As WarehouseQueryMessage
            Return New WarehouseQueryMessage With {.IOHSerial = serial, .Barcode = "", .login = "ann"}
        End Function

        <Test()> _
        Public Sub QuerySerialByBarcodeGivesTheOnHandRecordAndItsOrder()
            ' The run row supplies RunID and CheckFlag to the reply.
            TestDatabase.Exec("insert into oruns (run_id, invoice, check_flag) values ('R1', 'J00001', 'A')")
            Dim reply As WarehouseQueryMessage = New WarehouseGun().QuerySerial(Message("12345601001"))
            Assert.AreEqual(Codes.QUERYOK, reply.ResultCode)
            ' The description comes from the on-hand row (Sofa), not the product table; invoice
            ' and debtor come from the job linked to the serial.
            Assert.AreEqual("S12345|A1|Sofa|3|1|WH01 BAY01|12345601001|J00001|D1|R1|A", String.Join("|", reply.IOHSerial, reply.IOHGeneralProduct, reply.IOHDescription, reply.IOHQtyOnHand, reply.IOHQtyCommitted, _
                reply.IOHLocation, reply.Barcode, reply.Invoice, reply.Debtor, reply.RunID, reply.CheckFlag))
        End Sub

        <Test()> _
        Public Sub QuerySerialOfASerialListsItsBarcodesOrFindsNothing()
            ' A serial with several barcodes lists them instead of picking one.
            Dim reply As WarehouseQueryMessage = New WarehouseGun().QuerySerial(Message("S12345"))
            Assert.AreEqual(Codes.MULTIPLESERIALS, reply.ResultCode)
            ' Each option reads as barcode, item and location, one per barcode of the serial.
            Assert.AreEqual("12345601001 A1 STORE,12345601002 A2 STORE", String.Join(",", reply.OptionalCodes.ConvertAll(Function(c) c.Code & " " & c.Description)))
            ' S99999 has stock but no barcodes and gives GENERALFAULT, while a serial with neither
            ' gives QUERYNOMATCH.
            Assert.AreEqual(Codes.GENERALFAULT, New WarehouseGun().QuerySerial(Message("S99999")).ResultCode)
            Assert.AreEqual(Codes.QUERYNOMATCH, New WarehouseGun().QuerySerial(Message("NOPE")).ResultCode)
        End Sub

        <Test()> _
        Public Sub QuerySerialForALocationChangeGivesTheItem()
            Dim request As WarehouseQueryMessage = Message("12345601001")
            ' With the location-change action the reply describes a single item instead of a
            ' serial.
            request.whAction = WarehouseQueryMessage.warehouseAction.LOCNCHANGE
            Dim reply As WarehouseQueryMessage = New WarehouseGun().QuerySerial(request)
            Assert.AreEqual(Codes.QUERYOK, reply.ResultCode)
            ' Here IOHDescription is the product table's Sofa arm, unlike the plain query, and the
            ' item product doubles as the suite product.
            Assert.AreEqual("L|A1|Sofa arm|3|A1|S12345|12345601001|WH01 BAY01", String.Join("|", reply.whItem, reply.IOHItemProduct, reply.IOHDescription, reply.IOHQtyOnHand, reply.IOHSuiteProduct, reply.IOHSerial, reply.Barcode, reply.IOHLocation))
            request = Message("S99999")
            request.whAction = WarehouseQueryMessage.warehouseAction.LOCNCHANGE
            ' Under this action a serial with stock but no barcodes is answered from the on-hand
            ' row alone.
            reply = New WarehouseGun().QuerySerial(request)
            Assert.AreEqual("L|A5|Chair|1|WH02 BAY02", String.Join("|", reply.whItem, reply.IOHItemProduct, reply.IOHDescription, reply.IOHQtyOnHand, reply.IOHLocation))
            ' a barcode renamed to its job, and a barcode whose item is not on hand
            TestDatabase.Exec("insert into olineitems (invoice, shipment_serial) values ('J00001', '777777')")
            TestDatabase.Exec("insert into x02_cont_load (barcode, invoice, acode) values ('J0000101001', 'S12345', 'A1'), ('88888801001', 'S88888', 'A1')")
            ' The scanned barcode starts with 777777, which olineitems maps to job J00001, so the
            ' lookup is expected to use J0000101001 and find serial S12345.
            request = Message("77777701001")
            request.whAction = WarehouseQueryMessage.warehouseAction.LOCNCHANGE
            reply = New WarehouseGun().QuerySerial(request)
            Assert.AreEqual("QUERYOK|S12345|3|WH01 BAY01", String.Join("|", reply.ResultCode, reply.IOHSerial, reply.IOHQtyOnHand, reply.IOHLocation))
            request = Message("88888801001")
            request.whAction = WarehouseQueryMessage.warehouseAction.LOCNCHANGE
            ' A barcode whose serial S88888 has no on-hand row gives QUERYNOMATCH.
            Assert.AreEqual(Codes.QUERYNOMATCH, New WarehouseGun().QuerySerial(request).ResultCode)
        End Sub

        <Test()> _
        Public Sub MoveStockLogsTheMoveAndUpdatesStockAndBarcode()
            Dim request As New WarehouseQueryMessage With {.IOHSerial = "S12345", .IOHSuiteProduct = "A1", .IOHItemProduct = "A1", .IOHDescription = "Sofa", .login = "ann", _
                .IOHLocation = "WH09 BAY09", .IOHOldLocation = "WH01 BAY01", .Barcode = "12345601001"}
            ' The move is logged with type LOCN, the new and old locations, the user and the
            ' barcode.
            Assert.AreEqual(Codes.IOHMOVECOMPLETE, New WarehouseGun().MoveStock(request).ResultCode)
            Dim move As DataRow = TestDatabase.Query("select * from ion_hand_move").Rows(0)
            Assert.AreEqual("S12345|A1|LOCN|WH09 BAY09|WH01 BAY01|ann|12345601001", String.Join("|", move("shipment_serial"), move("product"), move("move_type"), move("new_location"), move("old_location"), move("move_user"), move("barcode")))
            ' move_date is compared with Today, so only the date part is stored.
            Assert.AreEqual(Today, move("move_date"))
            Assert.AreEqual("WH09 BAY09", TestDatabase.Scalar("select location from ion_hand where shipment_serial = 'S12345' and year_no = 2026"))
            ' Only the current year's row moves; the 2025 row keeps X.
            Assert.AreEqual("X", TestDatabase.Scalar("select location from ion_hand where shipment_serial = 'S12345' and year_no = 2025"))
            ' The barcode row keeps only the first five characters of the new location, so WH09
            ' BAY09 becomes WH09 with its trailing space.
            Assert.AreEqual("WH09 ", TestDatabase.Scalar("select location from x02_cont_load where barcode = '12345601001'"))
            request.login = ""
            ' An empty login makes the move fail with IOHMOVEDBFAULT.
            Assert.AreEqual(Codes.IOHMOVEDBFAULT, New WarehouseGun().MoveStock(request).ResultCode)
        End Sub

        <Test()> _
        Public Sub StockTakeItemRecordsTheTakeAndMovesTheStock()
            Dim request As WarehouseQueryMessage = Message("12345601001")
            ' A bare bay is sent: the warehouse part WH01 of the current location is kept, giving
            ' WH01 BAY05.
            request.IOHLocation = "BAY05"
            Dim reply As WarehouseQueryMessage = New WarehouseGun().StockTakeItem(request)
            Assert.AreEqual(Codes.QUERYOK, reply.ResultCode)
            ' After a stock take, IOHOldLocation carries the new location.
            Assert.AreEqual("WH01 BAY05", reply.IOHOldLocation)
            Assert.AreEqual("WH01 BAY05", TestDatabase.Scalar("select location from ion_hand where shipment_serial = 'S12345' and year_no = 2026"))
            ' The barcode row gets the scanned text exactly as sent, unlike the on-hand row.
            Assert.AreEqual("BAY05", TestDatabase.Scalar("select location from x02_cont_load where barcode = '12345601001'"))
            Dim zapped As DataRow = TestDatabase.Query("select * from x02_zapped").Rows(0)
            ' The take is recorded with the scanned location, the on-hand location before the
            ' move, the on-hand row's store flag F, and the user.
            Assert.AreEqual("12345601001|BAY05|WH01 BAY01|F|ann", String.Join("|", zapped("barcode"), zapped("location"), zapped("inv_location"), zapped("inv_store"), zapped("zap_user")))
            Assert.AreEqual(1L, TestDatabase.Scalar("select count(*) from x02_zap_log"))
            Dim move As DataRow = TestDatabase.Query("select * from ion_hand_move").Rows(0)
            ' The matching move row has type STKTK.
            Assert.AreEqual("S12345|A1|STKTK|WH01 BAY05|WH01 BAY01|ann", String.Join("|", move("shipment_serial"), move("product"), move("move_type"), move("new_location"), move("old_location"), move("move_user")))
            ' a serial with several products on hand: the barcode's own product is taken
            TestDatabase.Exec("insert into ion_hand values ('S12345', 'A2', 2026, 12, 'Sofa seat', 1, 0, 'WH03 BAY03', 'F')")
            ' With A1 and A2 both on hand under S12345, barcode 12345601002 carries item A2, so
            ' the A2 row at WH03 BAY03 is the one moved, to WH03 BAY06.
            request = Message("12345601002")
            request.IOHLocation = "BAY06"
            reply = New WarehouseGun().StockTakeItem(request)
            Assert.AreEqual("A2|Sofa seat", reply.IOHGeneralProduct & "|" & reply.IOHDescription)
            Assert.AreEqual("WH03 BAY06", TestDatabase.Scalar("select location from ion_hand where shipment_serial = 'S12345' and product = 'A2' and year_no = 2026"))
        End Sub

        <Test()> _
        Public Sub StockTakeItemOfASerialMovesItsOnlyItemOrZapsSeveral()
            Dim request As WarehouseQueryMessage = Message("S99999")
            ' A warehouse prefix alone is sent: WH07 replaces WH02 and the bay is kept, giving
            ' WH07 BAY02.
            request.IOHLocation = "WH07 "
            Call New WarehouseGun().StockTakeItem(request)
            Assert.AreEqual("WH07 BAY02", TestDatabase.Scalar("select location from ion_hand where shipment_serial = 'S99999'"))
            ' A serial-only take also logs a move.
            Assert.AreEqual("S99999", TestDatabase.Scalar("select shipment_serial from ion_hand_move"))
            TestDatabase.Exec("insert into ion_hand values ('S77777', 'A1', 2026, 12, 'Sofa', 1, 0, 'WH01 BAY01', 'F'), ('S77777', 'A2', 2026, 12, 'Seat', 1, 0, 'WH01 BAY01', 'F')")
            request = Message("S77777")
            request.IOHLocation = "WH07 "
            ' With two products on hand, the serial alone cannot pick one, so WHMULTIPLETAKE is
            ' returned.
            Assert.AreEqual(Codes.WHMULTIPLETAKE, New WarehouseGun().StockTakeItem(request).ResultCode)
        End Sub

        <Test()> _
        Public Sub StockTakeItemOfAZappedBarcodeOrOfNoStock()
            ' The first barcode already has a stock-take row at OLD; the second belongs to serial
            ' S55555, which has no stock.
            TestDatabase.Exec("insert into x02_cont_load (barcode, invoice, acode, line) values ('12345670001', 'S12345', 'A1', 1), ('55555501001', 'S55555', 'A1', 1)")
            TestDatabase.Exec("insert into x02_zapped (barcode, location) values ('12345670001', 'OLD')")
            TestDatabase.Exec("insert into ion_hand values ('123456', 'A1', 2026, 12, 'Sofa', 1, 0, 'WH01 BAY01', 'F')")
            Dim request As WarehouseQueryMessage = Message("1234567001")
            request.IOHLocation = "BAY07"
            Dim reply As WarehouseQueryMessage = New WarehouseGun().StockTakeItem(request)
            ' A barcode already taken reports STKMOVED, yet its take record and the stock are
            ' still updated.
            Assert.AreEqual(Codes.STKMOVED, reply.ResultCode)
            Assert.AreEqual("A1|Sofa|1", String.Join("|", reply.IOHGeneralProduct, reply.IOHDescription, reply.IOHQtyOnHand))
            Assert.AreEqual("BAY07", TestDatabase.Scalar("select location from x02_zapped where barcode = '12345670001'"))
            ' The on-hand row for 123456 moves to WH01 BAY07, and IOHOldLocation again holds the
            ' new location.
            Assert.AreEqual("WH01 BAY07|WH01 BAY07", TestDatabase.Scalar("select location from ion_hand where shipment_serial = '123456'") & "|" & reply.IOHOldLocation)
            request = Message("55555501001")
            request.IOHLocation = "BAY07"
            ' With no stock for the serial, NOONHAND3 is returned and a take row is still written,
            ' marked NOONHAND in inv_location.
            Assert.AreEqual(Codes.NOONHAND3, New WarehouseGun().StockTakeItem(request).ResultCode)
            Assert.AreEqual("NOONHAND", TestDatabase.Scalar("select inv_location from x02_zapped where barcode = '55555501001'"))
        End Sub

        <Test()> _
        Public Sub GetListOfEachListType()
            ' R1 has two jobs flagged A and L, R2 only U, R3 no flag, and R4 A.
            TestDatabase.Exec("insert into oruns (run_id, invoice, check_flag) values ('R1', 'J1', 'A'), ('R1', 'J2', 'L'), ('R2', 'J3', 'U'), ('R3', 'J4', null), ('R4', 'J5', 'A')")
            ' R1's load sequences are 3 and 7.
            TestDatabase.Exec("insert into x02_truck_load (run_id, load_seq) values ('R1', 3), ('R1', 7)")
            TestDatabase.Exec("insert into mace_param values ('STORE', 'S1'), ('STORE', 'S2'), ('LZBLOCN', 'L1'), ('OTHER', 'O1')")
            TestDatabase.Exec("insert into x02_container (container, status) values ('C1', 'COMPLETED'), ('C2', 'CLOSED'), ('C3', 'OPEN')")
            Dim list As Func(Of WarehouseQueryMessage.warehouseListType, String, WarehouseQueryMessage) = _
                Function(type, runId) New WarehouseGun().GetListOf(type, New WarehouseQueryMessage With {.RunID = runId})
            Dim describe As Func(Of WarehouseQueryMessage, String) = Function(m) String.Join(",", m.OptionalCodes.ConvertAll(Function(c) c.Code & ":" & c.Description))
            ' Runs R1 and R4 are expected once each with an empty description, in any order; R2
            ' and R3 are left out.
            CollectionAssert.AreEquivalent(New String() {"R1:", "R4:"}, list(WarehouseQueryMessage.warehouseListType.ACTIVERUNSONLY, "").OptionalCodes.ConvertAll(Function(c) c.Code & ":" & c.Description))
            ' The highest load sequence for R1 is 7.
            Assert.AreEqual("R1:7", describe(list(WarehouseQueryMessage.warehouseListType.ACTIVERUNSWITHMAXLOADSEQUENCE, "R1")))
            ' STORE rows are described as STORE and the LZBLOCN row as LOCN; other parameter names
            ' are left out.
            Assert.AreEqual("S1:STORE,S2:STORE,L1:LOCN", describe(list(WarehouseQueryMessage.warehouseListType.YORKBARSTORE, "")))
            ' For container status, RunID carries the container id; COMPLETED, CLOSED and OPEN
            ' each map to their own code, and an unknown container gives CONTAINERNOTFOUND.
            Assert.AreEqual(Codes.CONTAINERCOMPLETED, list(WarehouseQueryMessage.warehouseListType.CONTAINERSTATUS, "C1").ResultCode)
            Assert.AreEqual(Codes.CONTAINERCLOSED, list(WarehouseQueryMessage.warehouseListType.CONTAINERSTATUS, "C2").ResultCode)
            Assert.AreEqual(Codes.CONTAINEREXISTS, list(WarehouseQueryMessage.warehouseListType.CONTAINERSTATUS, "C3").ResultCode)
            Assert.AreEqual(Codes.CONTAINERNOTFOUND, list(WarehouseQueryMessage.warehouseListType.CONTAINERSTATUS, "C9").ResultCode)
        End Sub

        <Test()> _
        Public Sub AddItemToRunOfATruckLoadMovesTheJobToANewRun()
            ' Job J00001 sits on run R0 with no date or carrier, while R1 has a date and carrier
            ' TRUCK1 through job J00002.
            TestDatabase.Exec("insert into oruns (run_id, invoice, check_flag, run_date, run_carrier1) values ('R1', 'J00002', 'A', '2026-12-01 00:00:00', 'TRUCK1'), ('R0', 'J00001', 'A', null, '')")
            ' ZZ0001 is not a known barcode, and the run id is sent in lower case.
            Dim request As New WarehouseQueryMessage With {.Barcode = "ZZ0001", .Invoice = "J00001", .RunID = "r1", .IOHQtyCommitted = 4, .login = "ann"}
            Dim reply As WarehouseQueryMessage = New WarehouseGun().AddItemToRun(request)
            Assert.AreEqual(Codes.TRUCKLOADOK_NEWRUN, reply.ResultCode)
            ' The stored load sequence is 5, one above the 4 sent, and the reply carries 6.
            Assert.AreEqual(6, reply.IOHQtyCommitted)
            Dim run As DataRow = TestDatabase.Query("select * from oruns where invoice = 'J00001'").Rows(0)
            ' The job's only run row is now R1, with R1's date and first carrier; the third
            ' carrier CARRIER3 is the part of the job's carrier after its first ten characters,
            ' and checked becomes Y.
            Assert.AreEqual("R1|TRUCK1|CARRIER3|A|Y", String.Join("|", run("run_id"), run("run_carrier1"), run("run_carrier3"), run("check_flag"), run("checked")))
            Assert.AreEqual(#12/1/2026#, run("run_date"))
            ' The job is moved rather than copied: one run row remains.
            Assert.AreEqual(1L, TestDatabase.Scalar("select count(*) from oruns where invoice = 'J00001'"))
            Dim load As DataRow = TestDatabase.Query("select * from x02_truck_load").Rows(0)
            ' The truck load stores the scanned code as shipment_serial and the carrier text in
            ' full.
            Assert.AreEqual("R1|J00001|ZZ0001|D1|0123456789CARRIER3|5", String.Join("|", load("run_id"), load("invoice"), load("shipment_serial"), load("debtor"), load("carrier"), load("load_seq")))
            ' An invoice missing from oinvoices gives INVNOTFOUND.
            Assert.AreEqual(Codes.INVNOTFOUND, New WarehouseGun().AddItemToRun(New WarehouseQueryMessage With {.Barcode = "ZZ0001", .Invoice = "J99999", .RunID = "R1"}).ResultCode)
        End Sub

        <Test()> _
        Public Sub AddItemToRunOfABarcodeLoadsItOnTheTruck()
            TestDatabase.Exec("insert into oruns (run_id, invoice, check_flag) values ('R1', 'J00001', 'A')")
            ' A real barcode of serial S12345, whose job J00001 is already on run R1.
            Dim request As New WarehouseQueryMessage With {.Barcode = "12345601001", .Invoice = "J00001", .RunID = "R1", .IOHQtyCommitted = 4, .login = "ann"}
            Dim reply As WarehouseQueryMessage = New WarehouseGun().AddItemToRun(request)
            Assert.AreEqual(Codes.LOADOK, reply.ResultCode)
            ' The load sequence is one above the 4 sent; the general product and description take
            ' the barcode's mcode and material, and IOHSerial echoes the barcode.
            Assert.AreEqual("5|M1|MAT1|12345601001", String.Join("|", reply.IOHQtyCommitted, reply.IOHGeneralProduct, reply.IOHDescription, reply.IOHSerial))
            Dim load As DataRow = TestDatabase.Query("select * from x02_truck_load").Rows(0)
            ' pack_time is expected to hold the login.
            Assert.AreEqual("R1|12345601001|J00001|S12345|A1|M1|MAT1|D1|5|ann", String.Join("|", load("run_id"), load("barcode"), load("invoice"), load("shipment_serial"), load("acode"), load("mcode"), load("material"), load("debtor"), load("load_seq"), load("pack_time")))
            ' The WH01 part of the current on-hand location is replaced by TRUCK, giving
            ' TRUCKBAY01, while the barcode row gets TRUCK alone.
            Assert.AreEqual("TRUCKBAY01", TestDatabase.Scalar("select location from ion_hand where shipment_serial = 'S12345' and year_no = 2026"))
            Assert.AreEqual("TRUCK", TestDatabase.Scalar("select location from x02_cont_load where barcode = '12345601001'"))
            ' Loading moves the job from status 40 to 53LO and logs that change with the user.
            Assert.AreEqual("53LO", TestDatabase.Scalar("select order_status from oinvoices where invoice = 'J00001'"))
            Assert.AreEqual("J00001|D1|40|53LO|ann", String.Join("|", TestDatabase.Query("select invoice, debtor, old_status, new_status, chg_user from ostatus_log").Rows(0).ItemArray))
            ' The run row's check flag goes from A to L.
            Assert.AreEqual("L", TestDatabase.Scalar("select check_flag from oruns where run_id = 'R1' and invoice = 'J00001'"))
            ' An empty barcode is an admin load: it returns ADMINLOADOK, and the sent sequence 5
            ' comes back unchanged.
            Dim admin As WarehouseQueryMessage = New WarehouseGun().AddItemToRun(New WarehouseQueryMessage With {.Barcode = "", .Invoice = "J00001", .RunID = "R1", .IOHQtyCommitted = 5})
            Assert.AreEqual("ADMINLOADOK|5", admin.ResultCode.ToString & "|" & admin.IOHQtyCommitted)
            request.Invoice = "J00002"
            ' The barcode's serial belongs to J00001, so loading it against J00002 gives
            ' SERIALNOTINJOB.
            Assert.AreEqual(Codes.SERIALNOTINJOB, New WarehouseGun().AddItemToRun(request).ResultCode)
        End Sub

        <Test()> _
        Public Sub AddItemToContainerLoadsTheItemAndWritesTheManifest()
            ' Container C1 is open, in store AUSPER, the same store as the job, and bound for PER.
            TestDatabase.Exec("insert into x02_container values ('C1', 'V1', 'AUSPER', '2026-12-20 00:00:00', 'OPEN', 'PER')")
            Dim request As New WarehouseQueryMessage With {.Barcode = "12345601001", .Invoice = "J00001", .RunID = "C1", .login = "ann"}
            Dim reply As WarehouseQueryMessage = New WarehouseGun().AddItemToContainer(request)
            Assert.AreEqual(Codes.CONLOADOK, reply.ResultCode)
            ' The reply carries the debtor, item A1 in IOHDescription, mcode M1 in IOHLocation,
            ' the barcode's pack count 2 as quantity on hand, and 1 item loaded as committed.
            Assert.AreEqual("D1|A1|M1|2|1", String.Join("|", reply.Debtor, reply.IOHDescription, reply.IOHLocation, reply.IOHQtyOnHand, reply.IOHQtyCommitted))
            Dim load As DataRow = TestDatabase.Query("select * from x02_cont_load where barcode = '12345601001'").Rows(0)
            ' The barcode row records the container, the user, sequence 1 and today's date.
            Assert.AreEqual("C1|ann|1", String.Join("|", load("load_cont"), load("load_who"), load("load_seq")))
            Assert.AreEqual(Today, load("load_date"))
            Dim manifest As DataRow = TestDatabase.Query("select * from x02_manifest").Rows(0)
            ' The manifest row links the job to the container, with pre_ship holding the container
            ' id and the container's vessel and destination.
            Assert.AreEqual("J00001|C1|V1|PER", String.Join("|", manifest("invoice"), manifest("pre_ship"), manifest("vessel"), manifest("destination")))
            ' The first load moves the container from OPEN to LOADING.
            Assert.AreEqual("LOADING", TestDatabase.Scalar("select status from x02_container where container = 'C1'"))
            ' Without the override, the same barcode again gives ITEMALREADYLOADED.
            Assert.AreEqual(Codes.ITEMALREADYLOADED, New WarehouseGun().AddItemToContainer(request).ResultCode)
            Dim second As New WarehouseQueryMessage With {.Barcode = "12345601002", .Invoice = "J00001", .RunID = "C1", .login = "ann"}
            ' The second barcode of the same job gets committed 2, a running count for the job.
            Assert.AreEqual(2, New WarehouseGun().AddItemToContainer(second).IOHQtyCommitted)
            ' unloading one item while the other stays loaded leaves the job on the container
            request.ctrOverrideAlreadyLoaded = True
            ' With the override set, scanning an already loaded barcode unloads it.
            Assert.AreEqual(Codes.ITEMUNLOADED, New WarehouseGun().AddItemToContainer(request).ResultCode)
            ' The unloaded barcode's container is cleared to null, hence the ifnull; the other
            ' barcode stays on C1.
            Assert.AreEqual("|C1", TestDatabase.Scalar("select ifnull(load_cont, '') from x02_cont_load where barcode = '12345601001'") & "|" & TestDatabase.Scalar("select load_cont from x02_cont_load where barcode = '12345601002'"))
            ' Since one item remains loaded, the job's status reads 40 and its manifest row stays.
            Assert.AreEqual("40|C1", TestDatabase.Scalar("select order_status from oinvoices where invoice = 'J00001'") & "|" & TestDatabase.Scalar("select pre_ship from x02_manifest"))
        End Sub

        <Test()> _
        Public Sub AddItemToContainerChecksTheStoreOfTheDestination()
            TestDatabase.Exec("insert into x02_container values ('C1', 'V1', 'AUSPER', '2026-12-20 00:00:00', 'OPEN', 'PER')")
            ' The job's store F no longer matches the container's store AUSPER.
            TestDatabase.Exec("update oinvoices set store = 'F'")
            Dim request As New WarehouseQueryMessage With {.Barcode = "12345601001", .Invoice = "J00001", .RunID = "C1", .login = "ann"}
            Assert.AreEqual(Codes.INVSTOREINVALID, New WarehouseGun().AddItemToContainer(request).ResultCode)
            ' The override flag lets the same load through.
            request.ctrOverridePerthDebtor = True
            Assert.AreEqual(Codes.CONLOADOK, New WarehouseGun().AddItemToContainer(request).ResultCode)
        End Sub

    End Class

End Namespace
