Imports System.Reflection
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts

Namespace Tests

    <TestFixture()> _
    Public Class WarrantyTests

        ''' <summary>A registration whose text fields each hold their own name.</summary>
        Private Function Request(ByVal password As String) As WarrantyRequest
            ' Reflection sets each String property of Warranty to its own name, so the insert test
            ' can check every text column against its column name without listing the fields.
            Dim w As New Warranty
            For Each p As PropertyInfo In GetType(Warranty).GetProperties()
                If p.PropertyType Is GetType(String) Then p.SetValue(w, p.Name, Nothing)
            Next
            ' Non-string fields get fixed values that the insert test compares in their own cases;
            ' the two decimal places must come back unchanged.
            w.price_purchase = 1000.59D
            w.date_submit = #3/4/2026 5:06:07 PM#
            Return New WarrantyRequest With {.Warranty = w, .LoginToken = New LoginToken With {.Login = "PARTNERONE", .Password = password}}
        End Function

        <SetUp()> _
        Public Sub Empty()
            ' Clearing before each test lets the insert test expect exactly two rows, with this_id
            ' 2 on the second, and lets the failed-login test expect zero rows.
            TestDatabase.Clear()
        End Sub

        <Test()> _
        Public Sub InsertWritesEveryValueInItsColumn()
            Dim service As New Cylatia.Web.SCWS.ServiceImplementation.Warranty
            Assert.AreEqual("-1", service.Insert(Request("<PARTNERONE_PASSWORD>")).DBReponse.ResponseCode)
            ' A second insert is made so the row read below must carry this_id 2.
            Assert.AreEqual("-1", service.Insert(Request("<PARTNERONE_PASSWORD>")).DBReponse.ResponseCode)
            Dim rows As DataTable = TestDatabase.Query("select * from web_warranty order by this_id")
            Assert.AreEqual(2, rows.Rows.Count)
            For Each column As DataColumn In rows.Columns
                Select Case column.ColumnName
                    Case "this_id"
                        Assert.AreEqual(2L, rows.Rows(1)(column))
                    Case "price_purchase"
                        ' CDec converts whatever numeric type the database returns before it is
                        ' compared with the decimal.
                        Assert.AreEqual(1000.59D, CDec(rows.Rows(1)(column)))
                    Case "date_submit"
                        Assert.AreEqual(#3/4/2026 5:06:07 PM#, rows.Rows(1)(column))
                    Case Else
                        ' The column name is also passed as the assertion message, so a failure
                        ' names the column.
                        Assert.AreEqual(column.ColumnName, rows.Rows(1)(column), column.ColumnName)
                End Select
            Next
        End Sub

        <Test()> _
        Public Sub AFailedLoginThrows()
            Assert.Throws(Of System.Security.SecurityException)(Sub() Call New Cylatia.Web.SCWS.ServiceImplementation.Warranty().Insert(Request("wrong")))
            ' The count shows that the failed login stored no row.
            Assert.AreEqual(0L, TestDatabase.Scalar("select count(*) from web_warranty"))
        End Sub

        <Test()> _
        Public Sub ADatabaseErrorComesBackInTheResponse()
            ' Renaming the table makes the insert fail inside the database, and the error text is
            ' expected in ResponseDescription rather than as an exception.
            TestDatabase.Exec("alter table web_warranty rename to web_warranty_away")
            Try
                Dim response As DBResponse = New Cylatia.Web.SCWS.ServiceImplementation.Warranty().Insert(Request("<PARTNERONE_PASSWORD>")).DBReponse
                Assert.AreEqual("-1", response.ResponseCode)
                StringAssert.Contains("no such table", response.ResponseDescription)
                StringAssert.Contains("State:IX000", response.ResponseDescription)
            Finally
                ' Finally restores the table name even when an assertion fails, so later tests
                ' still find web_warranty.
                TestDatabase.Exec("alter table web_warranty_away rename to web_warranty")
            End Try
        End Sub

    End Class

End Namespace
