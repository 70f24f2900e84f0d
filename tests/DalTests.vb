Imports System.Configuration
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    <TestFixture()> _
    Public Class DalTests

        <SetUp()> _
        Public Sub Rows()
            ' TestDatabase.Clear runs before every test, so each test starts with exactly these
            ' two products, and the queries below count them and read them by position.
            TestDatabase.Clear()
            TestDatabase.Exec("insert into oproduct values ('P1', 'Sofa', 'SOFA', 1), ('P2', 'Chair', 'CHAIR', 2)")
        End Sub

        <Test()> _
        Public Sub ExecuteQueryAndDlookupThroughBothProviders()
            ' Each pass runs the same assertions against one provider, built from the DefaultSQL
            ' and DefaultIFX connection strings; the provider name is the message of the row-count
            ' assertion, so a failure shows which provider broke.
            For Each config As ConfigSettings In New ConfigSettings() { _
                    New ConfigSettings(DataProviderType.Sql, ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString), _
                    New ConfigSettings(DataProviderType.Informix, ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString)}
                Dim dal As New DAL
                ' ExecuteQuery returns Object and ReturnType.DataSetType asks for a DataSet;
                ' ordering by product makes row 1 the P2 row, whose pack_qty is 2.
                Dim ds As DataSet = CType(dal.ExecuteQuery(config, ReturnType.DataSetType, "select product, pack_qty from oproduct order by product"), DataSet)
                Assert.AreEqual(2, ds.Tables(0).Rows.Count, config.Provider.ToString)
                Assert.AreEqual("P2", ds.Tables(0).Rows(1)("product"))
                Assert.AreEqual(2, CInt(ds.Tables(0).Rows(1)("pack_qty")))
                Assert.AreEqual("Chair", dal.Dlookup(config, "description", "oproduct", "product = 'P2'"))
                Assert.AreEqual("Sofa", dal.Dlookup(config, "description", "oproduct", "product = 'P1'"))
                ' With no matching row, Dmax is expected to give an empty string rather than
                ' Nothing.
                Assert.AreEqual("", dal.Dmax(config, "pack_qty", "oproduct", "product = 'NONE'"))
            Next
        End Sub

        <Test()> _
        Public Sub TheConnectionIsReleasedAfterALookupAndItsOpenErrorsReachTheCaller()
            ' With a pool of one connection, the second lookup can open only if the first gave its
            ' connection back; otherwise it waits out the 3-second timeout and fails.
            Dim pooled As New ConfigSettings(DataProviderType.Sql, ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString & ";Max Pool Size=1;Connect Timeout=3")
            Assert.AreEqual("Chair", New DAL().Dlookup(pooled, "description", "oproduct", "product = 'P2'"))
            Assert.AreEqual("Sofa", New DAL().Dlookup(pooled, "description", "oproduct", "product = 'P1'"))
            ' Port 1 on the loopback address, where the open is expected to fail; the SqlException
            ' must reach the caller rather than turn into an empty result.
            Dim closed As New ConfigSettings(DataProviderType.Sql, "Data Source=127.0.0.1,1;User ID=test;Password=test;Encrypt=False;Connect Timeout=3")
            Assert.Throws(Of SqlClient.SqlException)(Sub() Call New DAL().Dlookup(closed, "description", "oproduct", "product = 'P1'"))
        End Sub

    End Class

End Namespace
