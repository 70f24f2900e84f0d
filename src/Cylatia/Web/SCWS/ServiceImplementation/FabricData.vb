Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes
Imports System.Web.Services
Imports System.Data.SqlClient
Imports IBM.Data.Informix
Imports Cylatia.SystemBase.sysFunction

Namespace Cylatia.Web.SCWS.ServiceImplementation
    ''' <summary>
    ''' Implements IFabricData, so each public member below must keep the exact signature that the
    ''' interface declares. The attributes publish the class as a web service named FabricData under
    ''' the Basic Profile 1.1 binding.
    ''' </summary>
    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True), _
     WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/02", Name:="FabricData")> _
    Public Class FabricData
        Implements IFabricData


        ''' <summary>
        ''' Builds one FabricData entry per distinct notes value on the order lines for the
        ''' requested shipping reference. Each value passes through a chain of lookups: oproduct by
        ''' description gives the product code, x02_fabric by product gives the cover name, colour,
        ''' material and range, and x02_fabspec by cover name gives the care and fibre details. The
        ''' exact name is tried first and a prefix match second. A failed step stops the chain, but
        ''' the entry is still returned with whatever was filled in.
        ''' </summary>
        Public Function GetByShipRef(ByVal lvFabricRequest As FabricDataRequest) As FabricDataResponse Implements ServiceContracts.IFabricData.GetByShipRef
            ' Start time. The elapsed milliseconds are measured from here and appended to
            ' ResponseDescription just before returning.
            Dim lvSD As Date = Now
            ' Both connections are declared outside the Try so that the Finally block can still
            ' reach them after an exception.
            Dim lvConnXX As System.Data.SqlClient.SqlConnection = Nothing
            Dim lvConnAcc As System.Data.SqlClient.SqlConnection = Nothing
            ' This is the entry currently being filled. It is replaced on each pass of the loop,
            ' and also when a second spec row starts a fresh entry.
            Dim lvFabricData As DataTypes.FabricData = Nothing

            Dim lvFabricResponse As New FabricDataResponse
            ' DBResponse is created up front so that the elapsed-time text can be appended to its
            ' ResponseDescription at the end.
            lvFabricResponse.DBResponse = New DBResponse
            ' Every pass of the loop adds at least one entry to this collection, and a pass can
            ' add two. An empty collection is returned only when no order lines match.
            Dim lvFabricDataCollection As New DataTypes.FabricDataCollection


            Dim lvConnStrXX As String
            Try
                Dim lvDescription As String = ""
                Dim lvProductCode As String = ""
                Dim lvFabricCoverName As String = ""

                Dim lvSQLString As String
                Dim lvDS As DataSet

                Dim lvSqlDA As SqlClient.SqlDataAdapter
                Dim lvCMD As SqlClient.SqlCommand
                Dim lvCMDAcc As SqlClient.SqlCommand

                ' Both connections are built from the same DefaultSQL string. They are separate
                ' objects so that the fabspec reads on the second connection can be opened and
                ' closed independently of the command that drives the oproduct and x02_fabric
                ' lookups.
                lvConnStrXX = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString
                lvConnXX = New SqlClient.SqlConnection(lvConnStrXX)

                lvConnStrXX = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString
                lvConnAcc = New SqlClient.SqlConnection(lvConnStrXX)


                ' lvCMDAcc gets no text here. Its SQL and its @Product parameter are set anew each
                ' time a fabspec lookup runs.
                lvCMDAcc = New SqlClient.SqlCommand()
                lvCMDAcc.Connection = lvConnAcc


                ' DISTINCT collapses repeated notes values, so a fabric description that appears
                ' on many lines of the shipment produces only one entry.
                lvSQLString = "SELECT distinct notes  FROM polineitems " & _
                        " WHERE shipping_ref = @ShippingRef"


                lvCMD = New System.Data.SqlClient.SqlCommand(lvSQLString, lvConnXX)
                ' Concatenating with "" turns a Nothing ShippingRef into an empty string, so the
                ' parameter is always a string. A missing reference therefore matches only rows
                ' whose shipping_ref is empty.
                lvCMD.Parameters.AddWithValue("@ShippingRef", "" & lvFabricRequest.ShippingRef)
                System.Diagnostics.Debug.Print(lvSQLString)
                Debug.Print(DateTime.Now.ToString & " Start")

                ' Fill opens the closed connection itself and closes it again afterwards. That is
                ' why the loop below checks the state and reopens before each ExecuteReader.
                lvSqlDA = New SqlClient.SqlDataAdapter(lvCMD)
                lvDS = New DataSet
                ' A timeout of 0 means the command waits without limit. The same command object is
                ' reused for every per-row lookup, so all of them inherit this setting.
                lvCMD.CommandTimeout = 0
                lvSqlDA.Fill(lvDS, "Fabric")
                ' Only the adapter is disposed here. lvCMD stays in use and is retargeted to
                ' oproduct and x02_fabric inside the loop.
                lvSqlDA.Dispose()

                Debug.Print(DateTime.Now.ToString & " end - " & lvDS.Tables(0).Rows.Count.ToString)
                ' With no matching order lines the loop is skipped and the response carries an
                ' empty collection.
                If lvDS.Tables(0).Rows.Count > 0 Then
                    Dim lvFabData As New DataSet
                    Dim lvFabCoverData As New DataSet
                    Dim lvFabSpecData As New DataSet
                    Dim i As Integer
                    For i = 0 To lvDS.Tables(0).Rows.Count - 1
                        ' A fresh entry for each notes value. It is added to the collection at the
                        ' end of the pass however far the lookups got.
                        lvFabricData = New DataTypes.FabricData
                        lvSQLString = "Select * from oproduct where description = @Description"
                        ' CoverDescription receives the trimmed notes text. The query parameter
                        ' below, however, is built from the raw notes value.
                        lvDescription = Trim(lvDS.Tables(0).Rows(i).Item("notes").ToString)
                        lvFabricData.CoverDescription = Trim(lvDescription)

                        lvCMD.CommandText = lvSQLString
                        ' Clear is required because the command still carries the parameter from
                        ' its previous use (@ShippingRef on the first pass, @Product later). Stale
                        ' parameters would otherwise be sent with the new text.
                        lvCMD.Parameters.Clear()
                        lvCMD.Parameters.AddWithValue("@Description", lvDS.Tables(0).Rows(i).Item("notes").ToString)
                        ' The connection can be closed at this point, either because Fill left it
                        ' closed or because the previous pass closed it after reading x02_fabric.
                        If lvCMD.Connection.State <> ConnectionState.Open Then
                            lvCMD.Connection.Open()
                        End If
                        Debug.Print(lvDescription & " - " & lvSQLString)
                        ' Only the first oproduct row with this description is used. Any further
                        ' rows are ignored.
                        Dim lvRDR As SqlClient.SqlDataReader = lvCMD.ExecuteReader
                        If lvRDR.Read Then
                            lvProductCode = Trim(lvRDR.Item("product").ToString)
                            lvFabricData.CoverCode = lvProductCode
                            ' A product code starting with ZX or ZY sets a preliminary CareCode. A
                            ' matching fabspec row later overwrites it with care_label. If no spec
                            ' row is found, the prefix value stays. For example, a ZY product
                            ' without a spec row ends up with "999".
                            If Left(lvProductCode, 2) = "ZX" Then
                                lvFabricData.CareCode = "Lea"
                            End If
                            If Left(lvProductCode, 2) = "ZY" Then
                                lvFabricData.CareCode = "999"
                            End If


                            lvSQLString = "Select * from x02_fabric where product = @Product"
                            Debug.Print(lvProductCode & " - " & lvSQLString)
                            ' The reader must be closed before the same connection can run another
                            ' command, because a connection without multiple active result sets
                            ' allows only one open reader at a time.
                            lvRDR.Close()

                            lvCMD.CommandText = lvSQLString
                            lvCMD.Parameters.Clear()
                            lvCMD.Parameters.AddWithValue("@Product", lvProductCode)
                            If lvCMD.Connection.State <> ConnectionState.Open Then
                                lvCMD.Connection.Open()
                            End If
                            ' Looks up the fabric master by the product code found in oproduct.
                            ' Again, only the first row is read.
                            lvRDR = lvCMD.ExecuteReader
                            If lvRDR.Read Then
                                lvFabricCoverName = Trim(lvRDR.Item("name").ToString)
                                lvFabricData.CoverName = lvFabricCoverName
                                ' colour, material and range go straight into Trim. A NULL in any
                                ' of them raises a cast error, which ends the whole call through
                                ' the rethrowing catch blocks.
                                lvFabricData.CoverColour = Trim(lvRDR.Item("colour"))

                                ' Material from x02_fabric is provisional. If a fabspec row is
                                ' found, the spec's type column replaces it.
                                lvFabricData.Material = Trim(lvRDR.Item("material"))
                                lvFabricData.Range = Trim(lvRDR.Item("range"))
                                lvConnStrXX = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString

                                ' The x02_fabric reader is closed first so that the connection
                                ' underneath it can be closed on the next step.
                                lvRDR.Close()
                                lvSQLString = "Select * from x02_fabspec where product = @Product"
                                Debug.Print(lvFabricCoverName & " - " & lvSQLString)

                                ' Both connections are closed before the spec lookup. lvCMDAcc's
                                ' connection is reopened just below, and lvCMD's connection is
                                ' reopened at the start of the next pass.
                                lvCMD.Connection.Close()
                                lvCMDAcc.Connection.Close()


                                lvCMDAcc.CommandText = lvSQLString

                                lvCMDAcc.CommandText = lvSQLString
                                lvCMDAcc.Parameters.Clear()
                                ' x02_fabspec is keyed by the cover name taken from x02_fabric,
                                ' not by the product code. The cover name is passed here untrimmed
                                ' beyond the Trim already applied when it was read.
                                lvCMDAcc.Parameters.AddWithValue("@Product", lvFabricCoverName)
                                If lvCMDAcc.Connection.State <> ConnectionState.Open Then
                                    lvCMDAcc.Connection.Open()
                                End If


                                Dim lvRDRAcc As SqlClient.SqlDataReader = lvCMDAcc.ExecuteReader
                                ' The first spec row fills the care and fibre fields of the
                                ' current entry. These fields overwrite the provisional CareCode
                                ' and Material.
                                If lvRDRAcc.Read Then
                                    lvFabricData.CareCode = Trim(lvRDRAcc.Item("care_label"))
                                    lvFabricData.Material = Trim(lvRDRAcc.Item("type"))
                                    lvFabricData.CareType = Trim(lvRDRAcc.Item("care_type"))

                                    ' The three fibre strings are reset to empty so that the
                                    ' appends below start clean. FibreContent is never filled
                                    ' further and always ends up empty.
                                    lvFabricData.PileFibreContent = ""
                                    lvFabricData.FibreContent = ""
                                    lvFabricData.BaseFibreContent = ""


                                    ' Each populated base slot appends its name and its percentage
                                    ' rounded by CInt, followed by a space. For example, Cotton at
                                    ' 60 and Polyester at 40 give "Cotton(60%) Polyester(40%) ".
                                    ' CInt rounds halves to even, so 32.5 shows as 32.
                                    If nz(lvRDRAcc.Item("base_1"), "") <> "" Then
                                        lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm1")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pcb1")) & "%) "
                                    End If
                                    If nz(lvRDRAcc.Item("base_2"), "") <> "" Then
                                        lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm2")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pcb2")) & "%) "
                                    End If
                                    ' Pile slots 1 to 4 build PileFibreContent in the same
                                    ' "name(pct%) " format. Each slot is checked independently, so
                                    ' an empty slot in the middle is simply skipped.
                                    If nz(lvRDRAcc.Item("pile_1"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_1")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_1")) & "%) "
                                    End If

                                    If nz(lvRDRAcc.Item("pile_2"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_2")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_2")) & "%) "
                                    End If
                                    If nz(lvRDRAcc.Item("pile_3"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_3")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_3")) & "%) "
                                    End If
                                    If nz(lvRDRAcc.Item("pile_4"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_4")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_4")) & "%) "
                                    End If


                                    Debug.Print(lvFabricData.CareCode)


                                    ' A second spec row ends the current entry, which is added to
                                    ' the collection at once, and starts a new one built only from
                                    ' that row. The new entry carries no description, cover code,
                                    ' name, colour or range. Any third or later row is ignored.
                                    If lvRDRAcc.Read Then

                                        lvFabricDataCollection.Add(lvFabricData)
                                        lvFabricData = New DataTypes.FabricData

                                        lvFabricData.CareCode = Trim(lvRDRAcc.Item("care_label"))
                                        lvFabricData.Material = Trim(lvRDRAcc.Item("type"))
                                        lvFabricData.CareType = Trim(lvRDRAcc.Item("care_type"))

                                        lvFabricData.PileFibreContent = ""
                                        lvFabricData.FibreContent = ""
                                        lvFabricData.BaseFibreContent = ""


                                        If nz(lvRDRAcc.Item("base_1"), "") <> "" Then
                                            lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm1")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pcb1")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("base_2"), "") <> "" Then
                                            lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm2")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pcb2")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_1"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_1")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_1")) & "%) "
                                        End If

                                        If nz(lvRDRAcc.Item("pile_2"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_2")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_2")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_3"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_3")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_3")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_4"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_4")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_4")) & "%) "
                                        End If


                                        Debug.Print(lvFabricData.CareCode)
                                    End If


                                    ' Only the reader is closed here. Its connection stays open
                                    ' until the next pass closes it or the final cleanup does.
                                    lvRDRAcc.Close()

                                Else
                                    ' No exact cover-name match, so the spec lookup falls back to
                                    ' a prefix match. For example, a cover name "Aston" becomes
                                    ' the pattern "Aston%", which also matches "Aston Plain". Any
                                    ' % or _ inside the name acts as a wildcard too.
                                    lvRDRAcc.Close()

                                    lvSQLString = "Select * from x02_fabspec where product like @Product"
                                    Debug.Print(lvFabricCoverName & " - ")

                                    lvCMDAcc.CommandText = lvSQLString
                                    lvCMDAcc.Parameters.Clear()
                                    lvCMDAcc.Parameters.AddWithValue("@Product", Trim(lvFabricCoverName) & "%")

                                    ' The connection is normally still open from the exact-match
                                    ' lookup, so the Open call is skipped.
                                    If lvCMDAcc.Connection.State <> ConnectionState.Open Then
                                        lvCMDAcc.Connection.Open()
                                    End If
                                    lvRDRAcc = lvCMDAcc.ExecuteReader
                                    ' The first prefix match fills the current entry exactly as an
                                    ' exact match would. Which row counts as first depends on the
                                    ' order in which the server returns them, because the query
                                    ' has no ORDER BY.
                                    If lvRDRAcc.Read Then
                                        lvFabricData.CareCode = Trim(lvRDRAcc.Item("care_label"))
                                        lvFabricData.Material = Trim(lvRDRAcc.Item("type"))
                                        lvFabricData.CareType = Trim(lvRDRAcc.Item("care_type"))

                                        lvFabricData.PileFibreContent = ""
                                        lvFabricData.FibreContent = ""
                                        lvFabricData.BaseFibreContent = ""


                                        If nz(lvRDRAcc.Item("base_1"), "") <> "" Then
                                            lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm1")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pcb1")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("base_2"), "") <> "" Then
                                            lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm2")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pcb2")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_1"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_1")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_1")) & "%) "
                                        End If

                                        If nz(lvRDRAcc.Item("pile_2"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_2")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_2")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_3"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_3")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_3")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_4"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_4")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_4")) & "%) "
                                        End If

                                        ' As with the exact match, a second prefix row ends the
                                        ' current entry and starts a new one holding only spec
                                        ' data. Further rows are ignored.
                                        If lvRDRAcc.Read Then


                                            lvFabricDataCollection.Add(lvFabricData)
                                            lvFabricData = New DataTypes.FabricData

                                            lvFabricData.CareCode = Trim(lvRDRAcc.Item("care_label"))
                                            lvFabricData.Material = Trim(lvRDRAcc.Item("type"))
                                            lvFabricData.CareType = Trim(lvRDRAcc.Item("care_type"))

                                            lvFabricData.PileFibreContent = ""
                                            lvFabricData.FibreContent = ""
                                            lvFabricData.BaseFibreContent = ""


                                            If nz(lvRDRAcc.Item("base_1"), "") <> "" Then
                                                lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm1")) & _
                                                                                    "(" & CInt(lvRDRAcc.Item("pcb1")) & "%) "
                                            End If
                                            If nz(lvRDRAcc.Item("base_2"), "") <> "" Then
                                                lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm2")) & _
                                                                                    "(" & CInt(lvRDRAcc.Item("pcb2")) & "%) "
                                            End If
                                            If nz(lvRDRAcc.Item("pile_1"), "") <> "" Then
                                                lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_1")) & _
                                                                                    "(" & CInt(lvRDRAcc.Item("pc_1")) & "%) "
                                            End If

                                            If nz(lvRDRAcc.Item("pile_2"), "") <> "" Then
                                                lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_2")) & _
                                                                                    "(" & CInt(lvRDRAcc.Item("pc_2")) & "%) "
                                            End If
                                            If nz(lvRDRAcc.Item("pile_3"), "") <> "" Then
                                                lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_3")) & _
                                                                                    "(" & CInt(lvRDRAcc.Item("pc_3")) & "%) "
                                            End If
                                            If nz(lvRDRAcc.Item("pile_4"), "") <> "" Then
                                                lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_4")) & _
                                                                                    "(" & CInt(lvRDRAcc.Item("pc_4")) & "%) "
                                            End If


                                        End If
                                        ' Closed only when a prefix row was found. If nothing
                                        ' matched, the reader is left open until the command is
                                        ' reused or the connections are closed.
                                        lvRDRAcc.Close()
                                    Else
                                        ' Without any spec row the entry keeps the x02_fabric
                                        ' material and any care code set from the ZX or ZY prefix.
                                        Debug.Print("No x02_fabspec - " & lvFabricCoverName)
                                    End If
                                End If

                            Else
                                ' Without an x02_fabric row the entry holds only the description,
                                ' the cover code and any prefix care code.
                                Debug.Print("No x02_fabric - " & lvProductCode)
                            End If

                        Else
                            ' Without an oproduct row the entry holds only CoverDescription.
                            Debug.Print("No oproduct - " & lvDescription)
                        End If
                        ' This Close covers the paths where the oproduct or x02_fabric reader is
                        ' still open. On the other paths the reader is already closed.
                        lvRDR.Close()
                        ' Adds the entry that is current at this point. After a two-row spec this
                        ' is the second, spec-only entry, the first having been added already.
                        lvFabricDataCollection.Add(lvFabricData)

                    Next


                End If
                ' Normal-path cleanup. Because both connections end up closed here, the Finally
                ' block's state checks skip its own Close and Dispose.
                lvCMDAcc.Dispose()
                lvCMD.Dispose()
                lvConnXX.Close()
                lvConnAcc.Close()
                lvConnXX.Dispose()
                lvConnAcc.Dispose()

                lvFabricResponse.FabricData = lvFabricDataCollection
                ' The elapsed time is appended as a number followed by " Milliseconds". For
                ' example, a call lasting one and a quarter seconds adds "1250 Milliseconds" or a
                ' fractional value such as "1250.4 Milliseconds".
                lvFabricResponse.DBResponse.ResponseDescription &= Now.Subtract(lvSD).TotalMilliseconds & " Milliseconds"
                Return lvFabricResponse

            Catch ex As SqlException

                ' The exception is logged to the debug output and rethrown unchanged, so the
                ' caller sees the original SqlException.
                Debug.Print(ex.ToString)

                Throw

            Catch ex As Exception
                Debug.Print(ex.ToString)
                Throw
            Finally
                ' This runs on every exit path. It closes and disposes a connection only if it is
                ' not already closed, which in practice means after an exception.
                If lvConnXX IsNot Nothing Then
                    If lvConnXX.State <> ConnectionState.Closed Then
                        lvConnXX.Close()
                        lvConnXX.Dispose()
                    End If
                End If
                If lvConnAcc IsNot Nothing Then
                    If lvConnAcc.State <> ConnectionState.Closed Then
                        lvConnAcc.Close()
                        lvConnAcc.Dispose()
                    End If
                End If
            End Try
        End Function


        Public Sub AddRollMove(ByVal lvRollMove As DataTypes.MobileRollMove) Implements ServiceContracts.IFabricData.AddRollMove
            Dim lvSD As Date = Now

            Throw New NotImplementedException
        End Sub

        Public Function ExistsOjsched(ByVal lvInvoice As String) As Boolean Implements ServiceContracts.IFabricData.ExistsOjsched
            Dim lvSD As Date = Now

            Throw New NotImplementedException
        End Function

        Public Function GetFabric(ByVal lvProductCode As String) As DataTypes.FabricData Implements ServiceContracts.IFabricData.GetFabric
            Dim lvSD As Date = Now

            Throw New NotImplementedException
        End Function

        Public Function GetFabric(ByVal lvName As String, ByVal lvColour As String) As DataTypes.FabricData Implements ServiceContracts.IFabricData.GetFabric
            Dim lvSD As Date = Now

            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Reserves the next batch number from the Informix DefaultIFX database. It reads
        ''' next_ibatch from mace_header, increments it, reads it again and returns "INR" followed
        ''' by the new value. For example, if the stored value is 41, the call returns "INR42" and
        ''' leaves 42 stored.
        ''' </summary>
        Public Function GetNextIBatchNo() As String Implements ServiceContracts.IFabricData.GetNextIBatchNo
            Dim lvSD As Date = Now
            Dim lvConnStrXX As String
            Dim lvBatchNo As String = ""
            ' The connection object is created before the Try so that the Finally block can always
            ' close it.
            Dim conn1 As New IfxConnection()


            Try


                lvConnStrXX = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
                conn1.ConnectionString = lvConnStrXX
                conn1.Open()

                Dim lvReturnInt As Integer
                Dim lvCheck1 As String
                Dim lvCheck2 As String
                Dim lvReturn As String
                ' Create a new Command object and specify the text and the
                ' connection for the Command object.
                Dim CMD1 As New IfxCommand("Select next_ibatch from mace_header", conn1)
                ' The update has no WHERE clause, so it increments next_ibatch on every row of
                ' mace_header. ExecuteScalar reads only the first row's value.
                Dim CMD2 As New IfxCommand("update mace_header set next_ibatch = next_ibatch + 1", conn1)
                ' Execute the Command object using the ExecuteScalar method.
                lvCheck1 = CMD1.ExecuteScalar().ToString
                lvReturnInt = CMD2.ExecuteNonQuery()
                ' The value is reread after the update. The check below compares the two readings
                ' as strings.
                lvCheck2 = CMD1.ExecuteScalar().ToString
                ' An unchanged value after the increment is treated as a failed update and
                ' reported as "DB Locked" instead of handing out a repeated number.
                If lvCheck2 = lvCheck1 Then
                    Throw New Exception("DB Locked")
                End If
                ' The returned batch number is the post-increment value with the INR prefix.
                lvReturn = "INR" & lvCheck2

                Return lvReturn


            Catch ex As IfxException
                Debug.WriteLine(ex.ToString)
                Throw
            Catch ex As Exception
                Debug.WriteLine(ex.ToString)
                Throw
            Finally
                ' Runs on success and on failure, so the Informix connection is closed either way.
                conn1.Close()
            End Try
        End Function

        ''' <summary>
        ''' Loads the x02_roll_master row for one roll code from Informix into a MobileRollMaster.
        ''' If several rows match, each one overwrites the fields and the last row read wins. If
        ''' none match, a new, unfilled MobileRollMaster is returned.
        ''' </summary>
        Public Function GetRollMaster(ByVal lvRollCode As String) As DataTypes.MobileRollMaster Implements ServiceContracts.IFabricData.GetRollMaster
            Dim lvSD As Date = Now
            Dim lvReturning As New MobileRollMaster

            ' Declared as Nothing outside the Try so that the Finally block can dispose it only
            ' when it was actually created.
            Dim lvConn As IfxConnection = Nothing
            Try
                Dim lvConnString As String


                lvConnString = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
                lvConn = New IfxConnection()
                lvConn.ConnectionString = lvConnString
                lvConn.Open()
                'return the whole of x02_roll_master  for this roll_code
                Dim lvSQLString As String = "Select * from x02_roll_master " & _
                                            "where roll_code = ?"


                Dim lvCMD As New IfxCommand(lvSQLString, lvConn)
                ' The Informix command binds by the position of the ? marker. Appending "" turns a
                ' Nothing roll code into an empty string.
                lvCMD.Parameters.Add(New IfxParameter("roll_code", lvRollCode & ""))
                ' The command gives up after 90 seconds. A timeout surfaces as an exception that
                ' is logged and rethrown.
                lvCMD.CommandTimeout = 90
                Dim lvRDR As IfxDataReader = lvCMD.ExecuteReader
                Dim lvFields As String = ""
                Dim i As Integer = 0
                Debug.WriteLine(DateTime.Now.ToString & " - " & i)

                ' Every matching row reassigns all the fields below. The counter i only feeds the
                ' debug timing lines.
                Do While lvRDR.Read
                    If lvFields = "" Then
                        Dim x As Integer = 0
                        Dim lvFieldCount As Integer = lvRDR.FieldCount - 1
                        For x = 0 To lvFieldCount
                            lvFields &= lvRDR.GetName(x) & ":" & lvRDR.Item(x).ToString & " - " & lvRDR.GetDataTypeName(x) & vbCrLf
                        Next
                    End If
                    ' Each column goes through nz with "0" for the numeric fields and "" for the
                    ' text fields, and the result is assigned directly to the property.
                    lvReturning.Avail_meters = nz(lvRDR.Item("avail_meters"), "0")
                    lvReturning.Colour = nz(lvRDR.Item("colour"), "")
                    lvReturning.Die_lot = nz(lvRDR.Item("die_lot"), "")
                    lvReturning.Location = nz(lvRDR.Item("location"), "")
                    lvReturning.Marking = nz(lvRDR.Item("marking"), "")
                    lvReturning.Meters = nz(lvRDR.Item("meters"), "0")
                    lvReturning.Mill = nz(lvRDR.Item("mill"), "")
                    lvReturning.Name = nz(lvRDR.Item("name"), "")
                    lvReturning.Po_number = nz(lvRDR.Item("po_number"), "")
                    ' rec_date is converted with CDate and no nz guard, so a NULL rec_date raises
                    ' a cast error and aborts the call.
                    lvReturning.Rec_date = CDate(lvRDR.Item("rec_date"))
                    lvReturning.Rec_meters = nz(lvRDR.Item("rec_meters"), "0")
                    lvReturning.Rec_yards = nz(lvRDR.Item("rec_yards"), "0")
                    lvReturning.Roll_code = nz(lvRDR.Item("roll_code"), "")
                    lvReturning.Status = nz(lvRDR.Item("status"), "")
                    lvReturning.Supplier = nz(lvRDR.Item("supplier"), "")

                    i += 1
                Loop
                Debug.WriteLine(DateTime.Now.ToString & " - " & i)
                ' Normal-path cleanup. On the error path, the Finally block's Dispose releases the
                ' connection instead.
                lvRDR.Close()
                lvCMD.Dispose()
                lvConn.Close()


            Catch ex As IfxException
                Debug.WriteLine(ex.ToString)
                Throw
            Catch ex As Exception
                Debug.WriteLine(ex.ToString)
                Throw
            Finally
                If lvConn IsNot Nothing Then
                    lvConn.Dispose()
                End If

            End Try

            ' Reached only when no exception occurred, because both catch blocks rethrow.
            Return lvReturning

        End Function

        Public Function GetRollMoves(ByVal lvRollCode As String) As DataTypes.MobileRollMove Implements ServiceContracts.IFabricData.GetRollMoves
            Dim lvSD As Date = Now

            Throw New NotImplementedException
        End Function

        Public Sub UpdateRollMasterLocation(ByVal lvRollCode As String, ByVal lvLocation As String) Implements ServiceContracts.IFabricData.UpdateRollMasterLocation
            Dim lvSD As Date = Now

            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Like GetByShipRef, but it selects the distinct notes values from order lines placed in
        ''' the last year by the creditor tied to the caller's login. It then runs the same
        ''' oproduct, x02_fabric and x02_fabspec chain. The differences are that only the first spec
        ''' row is used, and that an entry whose cover name equals that of the last spec result
        ''' reuses that result without querying.
        ''' </summary>
        Public Function GetByCredtr(ByVal FabricDataRequest As FabricDataRequest) As FabricDataResponse Implements ServiceContracts.IFabricData.GetByCredtr
            Dim lvSD As Date = Now
            Dim lvConnXX As System.Data.SqlClient.SqlConnection = Nothing
            Dim lvConnAcc As System.Data.SqlClient.SqlConnection = Nothing
            ' lvFabData is a one-entry cache holding the most recent entry whose spec lookup
            ' succeeded. It is compared by cover name with each new entry.
            Dim lvFabData As DataTypes.FabricData = Nothing
            Dim lvFabricData As DataTypes.FabricData = Nothing

            Dim lvFabricResponse As New FabricDataResponse
            lvFabricResponse.DBResponse = New DBResponse
            Dim lvFabricDataCollection As New DataTypes.FabricDataCollection


            Dim lvConnStrXX As String
            Try
                Dim lvDescription As String = ""
                Dim lvProductCode As String = ""
                Dim lvFabricCoverName As String = ""

                Dim lvSQLString As String
                Dim lvDS As DataSet

                Dim lvSqlDA As SqlClient.SqlDataAdapter
                Dim lvCMD As SqlClient.SqlCommand
                Dim lvCMDAcc As SqlClient.SqlCommand

                lvConnStrXX = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString
                lvConnXX = New SqlClient.SqlConnection(lvConnStrXX)

                lvConnStrXX = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString
                lvConnAcc = New SqlClient.SqlConnection(lvConnStrXX)


                ' lvCMDAcc is bound to the second connection. Its SQL and parameter are set anew
                ' for each spec lookup.
                lvCMDAcc = New SqlClient.SqlCommand()
                lvCMDAcc.Connection = lvConnAcc

                Dim lvCreditor As String
                ' Each known login maps to a fixed creditor code, with two logins sharing the same
                ' code. Any other login falls through to "ZZZZ". Only these literal values ever
                ' reach the query text built below.
                Select Case FabricDataRequest.LoginToken.Login
                    Case "LAZBOYTHAILAND"
                        lvCreditor = "1LAZY"
                    Case "PREMIER"
                        lvCreditor = "1PRE"
                    Case "SUPERB"
                        lvCreditor = "1SUP"
                    Case "CYLATIA"
                        lvCreditor = "1LAZY"
                    Case Else
                        lvCreditor = "ZZZZ"
                End Select
                ' The cut-off is one year before today's date. It is written into the SQL as
                ' unpadded month/day/year text, so the server reads it according to its own
                ' date-format setting.
                Dim lvFromDate As Date = DateTime.Today.AddYears(-1)
                lvSQLString = "SELECT distinct notes  FROM polineitems " &
                        " WHERE credtr = '" & lvCreditor & "'" &
                        " AND order_date >= '" & lvFromDate.Month.ToString & "/" & lvFromDate.Day.ToString & "/" & lvFromDate.Year.ToString & "'"

                ' The cache starts as an empty entry, so the first cover name is compared against
                ' an entry that has not been filled.
                lvFabData = New DataTypes.FabricData
                lvCMD = New System.Data.SqlClient.SqlCommand(lvSQLString, lvConnXX)
                System.Diagnostics.Debug.Print(lvSQLString)
                Debug.Print(DateTime.Now.ToString & " Start")

                lvSqlDA = New SqlClient.SqlDataAdapter(lvCMD)
                lvDS = New DataSet
                ' A timeout of 0 removes the limit for the notes query and for every lookup that
                ' reuses this command.
                lvCMD.CommandTimeout = 0
                lvSqlDA.Fill(lvDS, "Fabric")
                lvSqlDA.Dispose()

                Debug.Print(DateTime.Now.ToString & " end - " & lvDS.Tables(0).Rows.Count.ToString)
                ' Debug output only. It prints the first row object when there is one.
                If lvDS.Tables(0).Rows.Count > 0 Then
                    Debug.Print(lvDS.Tables(0).Rows(0).ToString)
                End If

                Dim lvFabCoverData As New DataSet
                Dim lvFabSpecData As New DataSet
                Dim lvTestData As New DataSet
                Dim i As Integer
                ' No matching order lines means no passes, and the response then carries an empty
                ' collection.
                For i = 0 To lvDS.Tables(0).Rows.Count - 1
                    lvFabricData = New DataTypes.FabricData
                    lvSQLString = "Select * from oproduct where description = @Description"
                    lvDescription = Trim(lvDS.Tables(0).Rows(i).Item("notes").ToString)
                    lvFabricData.CoverDescription = lvDescription

                    lvCMD.CommandText = lvSQLString
                    lvCMD.Parameters.Clear()
                    ' Unlike GetByShipRef, this method queries oproduct with the trimmed
                    ' description.
                    lvCMD.Parameters.AddWithValue("@Description", lvDescription)
                    If lvCMD.Connection.State <> ConnectionState.Open Then
                        lvCMD.Connection.Open()
                    End If
                    Debug.Print(lvDescription & " - " & lvSQLString)
                    Dim lvRDR As SqlClient.SqlDataReader = lvCMD.ExecuteReader
                    If lvRDR.Read Then
                        lvProductCode = Trim(lvRDR.Item("product").ToString)
                        lvFabricData.CoverCode = lvProductCode
                        ' Mid with start 1 and length 2 takes the first two characters. ZX and ZY
                        ' products get a provisional CareCode that a later spec row overwrites.
                        If Mid(lvProductCode, 1, 2) = "ZX" Then
                            lvFabricData.CareCode = "Lea"
                        End If
                        If Mid(lvProductCode, 1, 2) = "ZY" Then
                            lvFabricData.CareCode = "999"
                        End If


                        lvSQLString = "Select * from x02_fabric where product = @Product"


                        ' The oproduct reader must be closed before the same connection can
                        ' execute the x02_fabric query.
                        lvRDR.Close()
                        Debug.Print(lvProductCode & " - " & lvSQLString)

                        lvCMD.CommandText = lvSQLString
                        lvCMD.Parameters.Clear()
                        lvCMD.Parameters.AddWithValue("@Product", lvProductCode)
                        If lvCMD.Connection.State <> ConnectionState.Open Then
                            lvCMD.Connection.Open()
                        End If
                        lvRDR = lvCMD.ExecuteReader
                        If lvRDR.Read Then
                            lvFabricCoverName = Trim(lvRDR.Item("name").ToString)

                            lvFabricData.CoverName = lvFabricCoverName

                            ' colour, material and range are passed to Trim without a guard, so a
                            ' NULL in any of them raises a cast error that ends the call.
                            lvFabricData.CoverColour = Trim(lvRDR.Item("colour"))

                            lvFabricData.Material = Trim(lvRDR.Item("material"))
                            lvFabricData.Range = Trim(lvRDR.Item("range"))

                            lvConnStrXX = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString

                            'here has done this fab before
                            If lvFabData.CoverName = lvFabricCoverName Then
                                'use the care code  material from the old one
                                Debug.WriteLine(lvFabData.CoverName & " : " & lvFabricCoverName)
                                ' On a cache hit the spec fields are copied field by field into
                                ' the new entry. The two entries stay separate objects. The cache
                                ' helps only when equal cover names arrive back to back, and the
                                ' order of DISTINCT results is not fixed without an ORDER BY.
                                lvFabricData.CareCode = lvFabData.CareCode
                                lvFabricData.Material = lvFabData.Material
                                lvFabricData.CareType = lvFabData.CareType
                                lvFabricData.PileFibreContent = lvFabData.PileFibreContent
                                lvFabricData.FibreContent = lvFabData.FibreContent
                                lvFabricData.BaseFibreContent = lvFabData.BaseFibreContent
                            Else
                                lvSQLString = "Select * from x02_fabspec where product = @Product"
                                Debug.Print(lvFabricCoverName & " - " & lvSQLString)

                                ' The x02_fabric reader is closed before switching to the spec
                                ' lookup. lvCMD's connection stays open for the next pass.
                                lvRDR.Close()
                                Debug.WriteLine(Now.ToShortTimeString & " A ConnState:" & lvCMDAcc.Connection.State.ToString)
                                ' The spec connection is closed here and reopened just below, so
                                ' each spec lookup runs on a freshly opened connection.
                                If lvCMDAcc.Connection.State <> ConnectionState.Closed Then
                                    lvCMDAcc.Connection.Close()
                                End If
                                Debug.WriteLine(Now.ToShortTimeString & " B ConnState:" & lvCMDAcc.Connection.State.ToString)


                                lvCMDAcc.CommandText = lvSQLString
                                lvCMDAcc.Parameters.Clear()
                                ' The spec key is the trimmed cover name from x02_fabric.
                                lvCMDAcc.Parameters.AddWithValue("@Product", Trim(lvFabricCoverName))
                                Debug.WriteLine(Now.ToShortTimeString & " C ConnState:" & lvCMDAcc.Connection.State.ToString)
                                If lvCMDAcc.Connection.State <> ConnectionState.Open Then
                                    Debug.WriteLine(Now.ToShortTimeString & " D ConnState:" & lvCMDAcc.Connection.State.ToString)
                                    lvCMDAcc.Connection.Open()
                                    Debug.WriteLine(Now.ToShortTimeString & " E ConnState:" & lvCMDAcc.Connection.State.ToString)
                                End If
                                Debug.WriteLine(Now.ToShortTimeString & " F ConnState:" & lvCMDAcc.Connection.State.ToString)
                                Dim lvRDRAcc As SqlClient.SqlDataReader = lvCMDAcc.ExecuteReader
                                Debug.WriteLine(Now.ToShortTimeString & " G ConnState:" & lvCMDAcc.Connection.State.ToString)
                                ' Only the first exact-match spec row is read. Any further rows
                                ' are ignored.
                                If lvRDRAcc.Read Then
                                    lvFabricData.CareCode = Trim(lvRDRAcc.Item("care_label"))
                                    lvFabricData.Material = Trim(lvRDRAcc.Item("type"))
                                    lvFabricData.CareType = Trim(lvRDRAcc.Item("care_type"))

                                    lvFabricData.PileFibreContent = ""
                                    lvFabricData.FibreContent = ""
                                    lvFabricData.BaseFibreContent = ""


                                    ' Fibre strings use the same "name(pct%) " format as in
                                    ' GetByShipRef. For example, Wool at 80 and Nylon at 20 give
                                    ' "Wool(80%) Nylon(20%) ", with CInt rounding halves to even.
                                    If nz(lvRDRAcc.Item("base_1"), "") <> "" Then
                                        lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm1")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pcb1")) & "%) "
                                    End If
                                    If nz(lvRDRAcc.Item("base_2"), "") <> "" Then
                                        lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm2")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pcb2")) & "%) "
                                    End If
                                    If nz(lvRDRAcc.Item("pile_1"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_1")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_1")) & "%) "
                                    End If

                                    If nz(lvRDRAcc.Item("pile_2"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_2")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_2")) & "%) "
                                    End If
                                    If nz(lvRDRAcc.Item("pile_3"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_3")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_3")) & "%) "
                                    End If
                                    If nz(lvRDRAcc.Item("pile_4"), "") <> "" Then
                                        lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_4")) & _
                                                                            "(" & CInt(lvRDRAcc.Item("pc_4")) & "%) "
                                    End If


                                    Debug.Print(lvFabricData.CareCode)
                                    ' The cache now refers to the very entry that is added to the
                                    ' collection. A later cache hit copies values out of it, and
                                    ' nothing writes back into it.
                                    lvFabData = lvFabricData
                                    lvRDRAcc.Close()

                                Else
                                    lvRDRAcc.Close()

                                    ' No exact spec row, so the lookup retries with the cover name
                                    ' as a prefix, as in "Name%". Wildcard characters inside the
                                    ' name also take effect.
                                    lvSQLString = "Select * from x02_fabspec where product like @Product"
                                    Debug.Print(lvFabricCoverName & " - ")

                                    ' The connection is closed unconditionally before the retry,
                                    ' even if it is already closed.
                                    lvCMDAcc.Connection.Close()
                                    lvCMDAcc.CommandText = lvSQLString
                                    lvCMDAcc.Parameters.Clear()
                                    lvCMDAcc.Parameters.AddWithValue("@Product", Trim(lvFabricCoverName) & "%")
                                    If lvCMDAcc.Connection.State <> ConnectionState.Open Then
                                        lvCMDAcc.Connection.Open()
                                    End If
                                    ' The cache is cleared before the prefix lookup. If no prefix
                                    ' row matches, the previous spec result is no longer reused
                                    ' for the next entry.
                                    lvFabData = New DataTypes.FabricData
                                    lvRDRAcc = lvCMDAcc.ExecuteReader
                                    ' The first prefix match fills the entry and becomes the new
                                    ' cache. Later matching rows are never read.
                                    If lvRDRAcc.Read Then
                                        lvFabricData.CareCode = Trim(lvRDRAcc.Item("care_label"))
                                        lvFabricData.Material = Trim(lvRDRAcc.Item("type"))
                                        lvFabricData.CareType = Trim(lvRDRAcc.Item("care_type"))

                                        lvFabricData.PileFibreContent = ""
                                        lvFabricData.FibreContent = ""
                                        lvFabricData.BaseFibreContent = ""


                                        If nz(lvRDRAcc.Item("base_1"), "") <> "" Then
                                            lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm1")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pcb1")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("base_2"), "") <> "" Then
                                            lvFabricData.BaseFibreContent &= Trim(lvRDRAcc.Item("b_nm2")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pcb2")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_1"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_1")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_1")) & "%) "
                                        End If

                                        If nz(lvRDRAcc.Item("pile_2"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_2")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_2")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_3"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_3")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_3")) & "%) "
                                        End If
                                        If nz(lvRDRAcc.Item("pile_4"), "") <> "" Then
                                            lvFabricData.PileFibreContent &= Trim(lvRDRAcc.Item("name_4")) & _
                                                                                "(" & CInt(lvRDRAcc.Item("pc_4")) & "%) "
                                        End If

                                        lvFabData = lvFabricData
                                        lvRDRAcc.Close()
                                    Else
                                        ' Without a spec row the entry keeps the x02_fabric
                                        ' material and any provisional care code. The cache stays
                                        ' empty.
                                        Debug.Print("No x02_fabspec - " & lvFabricCoverName)
                                        lvRDRAcc.Close()
                                    End If
                                End If
                            End If
                        Else
                            Debug.Print("No x02_fabric - " & lvProductCode)
                        End If

                    Else
                        Debug.Print("No oproduct - " & lvDescription)
                    End If
                    ' Covers the paths where the oproduct or x02_fabric reader is still open. On
                    ' the other paths the reader was already closed.
                    lvRDR.Close()
                    ' One entry per notes value, whether or not every lookup succeeded. The
                    ' collection size therefore equals the number of distinct notes rows.
                    lvFabricDataCollection.Add(lvFabricData)

                Next


                ' Normal-path cleanup leaves both connections closed, so the state checks in the
                ' Finally block skip them.
                lvCMDAcc.Dispose()
                lvCMD.Dispose()
                lvConnXX.Close()
                lvConnAcc.Close()
                lvConnXX.Dispose()
                lvConnAcc.Dispose()

                lvFabricResponse.FabricData = lvFabricDataCollection
                ' Appends the elapsed milliseconds since the start of the call, followed by "
                ' Milliseconds", to the response description.
                lvFabricResponse.DBResponse.ResponseDescription &= Now.Subtract(lvSD).TotalMilliseconds & " Milliseconds"
                Return lvFabricResponse

            Catch ex As SqlException
                ' Each server error carried by the SqlException is logged separately before the
                ' whole exception is logged and rethrown unchanged.
                Dim i As Integer
                For i = 0 To ex.Errors.Count - 1
                    Debug.WriteLine(ex.Errors.Item(i).ToString)
                Next
                Debug.WriteLine(ex.ToString)


                Throw

            Catch ex As Exception
                Debug.WriteLine(ex.ToString)


                Throw
            Finally
                ' On an exception, any connection that is still open is closed and disposed here.
                ' Connections that are already closed are left alone.
                If lvConnXX IsNot Nothing Then
                    If lvConnXX.State <> ConnectionState.Closed Then
                        lvConnXX.Close()
                        lvConnXX.Dispose()
                    End If
                End If
                If lvConnAcc IsNot Nothing Then
                    If lvConnAcc.State <> ConnectionState.Closed Then
                        lvConnAcc.Close()
                        lvConnAcc.Dispose()
                    End If
                End If
            End Try

        End Function


        Public Function GetNextRollStkBatchNo() As String Implements ServiceContracts.IFabricData.GetNextRollStkBatchNo
            Dim lvSD As Date = Now

            Throw New NotImplementedException
        End Function
    End Class
End Namespace
