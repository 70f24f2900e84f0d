Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    <TestFixture()> _
    Public Class FabricInformixTests

        <SetUp()> _
        Public Sub Empty()
            TestDatabase.Clear()
        End Sub

        <Test()> _
        Public Sub GetNextIBatchNoReturnsTheNextNumberAndStoresIt()
            ' Starting from 41, each call hands out the next number with the INR prefix and writes
            ' it back, so two calls give INR42 and then INR43 and leave 43 in the table.
            TestDatabase.Exec("insert into mace_header values (41)")
            Assert.AreEqual("INR42", New FabricData().GetNextIBatchNo())
            Assert.AreEqual("INR43", New FabricData().GetNextIBatchNo())
            Assert.AreEqual(43L, TestDatabase.Scalar("select next_ibatch from mace_header"))
        End Sub

        <Test()> _
        Public Sub GetNextIBatchNoThrowsWhenTheNumberDoesNotMove()
            ' A null number cannot be advanced, so the call is expected to throw a plain Exception
            ' whose message is exactly "DB Locked".
            TestDatabase.Exec("insert into mace_header values (null)")
            Assert.AreEqual("DB Locked", Assert.Throws(Of Exception)(Sub() Call New FabricData().GetNextIBatchNo()).Message)
        End Sub

        <Test()> _
        Public Sub GetRollMasterReturnsEveryFieldOfTheRoll()
            TestDatabase.Exec("insert into x02_roll_master values ('R1', 12.5, 'RED', 'LOT7', 'A01', 'MK', 30.25, 'MILL', 'VELVET', 'PO9', '2026-02-03 00:00:00', 31, 33.9, 'OPEN', 'SUPP')")
            Dim roll As Cylatia.Web.SCWS.DataTypes.MobileRollMaster = New FabricData().GetRollMaster("R1")
            ' Joining the ten text fields with "|" checks them all against the inserted row in one
            ' comparison; the numbers and the date are checked separately below.
            Assert.AreEqual("R1|RED|LOT7|A01|MK|MILL|VELVET|PO9|OPEN|SUPP", String.Join("|", roll.Roll_code, roll.Colour, roll.Die_lot, roll.Location, roll.Marking, roll.Mill, roll.Name, roll.Po_number, roll.Status, roll.Supplier))
            Assert.AreEqual(New Double() {12.5, 30.25, 31, 33.9}, New Double() {roll.Avail_meters, roll.Meters, roll.Rec_meters, roll.Rec_yards})
            Assert.AreEqual(#2/3/2026#, roll.Rec_date)
            ' An unknown roll still yields an object, only with no Roll_code, rather than Nothing
            ' or an exception.
            Assert.IsNull(New FabricData().GetRollMaster("NONE").Roll_code)
        End Sub

    End Class

End Namespace
