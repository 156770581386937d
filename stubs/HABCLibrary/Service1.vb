' Stand-in for HABCLibrary's Service1, the maker's own library that no registry serves. Business
' Central cannot run here: its stand-in is a folder, Utils.BCinstance, with a subfolder per company
' (Utils.BCcomp) holding one DataSet XML file, written with its schema, per table.
' ValidateData is the site's licence check: this stand-in always refuses it.
Imports System.Data.SqlClient
Imports System.IO

Public Class Service1
    Public Property BC_sync As Boolean
    Public Property syncFieldUpdated As Boolean

    ''' <summary>
    ''' The licence check of the site: no site is validated here, so it always refuses.
    ''' </summary>
    Public Function ValidateData(ByVal siteCode As String, ByVal SQLConn As SqlConnection) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Takes (lock True) or releases the company lock, the SYNCUSER field of BC's company information.
    ''' Taking fails while another name holds it; releasing throws when BC no longer holds this name.
    ''' </summary>
    Public Function CompanyLock(ByVal lock As Boolean) As Boolean
        Dim info As DataTable = LoadBC("COMPANYINFO")
        Dim holder As String = info.Rows(0)("SYNCUSER").ToString

        If lock Then
            If holder <> "" AndAlso holder <> Utils.myServName Then Return False
            info.Rows(0)("SYNCUSER") = Utils.myServName
        ElseIf holder <> Utils.myServName Then
            Throw New InvalidOperationException("The sync user was cleared in Business Central.")
        Else
            info.Rows(0)("SYNCUSER") = ""
        End If

        SaveBC(info)
        syncFieldUpdated = lock
        Return True
    End Function

    ''' <summary>
    ''' Sends every IxriZo document not yet sent to BC as a sales header with its lines, read in
    ''' Utils.lineInsSort order and numbered by steps of Utils.line_inc, and marks it sent.
    ''' </summary>
    Public Sub InsertDocs()
        Using SQLConn As SqlConnection = Connect()
            Dim docs As New DataTable
            Using adapter As New SqlDataAdapter("SELECT DOCNUM, DOCTYPE, CUSTNUM FROM DOCHEADER WHERE SENT=0", SQLConn)
                adapter.Fill(docs)
            End Using

            Dim bcHeaders As DataTable = LoadBC("SALESHEADER")
            Dim bcLines As DataTable = LoadBC("SALESLINE")

            For Each doc As DataRow In docs.Rows
                Dim lines As New DataTable
                Using adapter As New SqlDataAdapter("SELECT ITEMNUM, QTY FROM DOCLINES WHERE DOCNUM=@DOCNUM ORDER BY " & Utils.lineInsSort, SQLConn)
                    adapter.SelectCommand.Parameters.AddWithValue("@DOCNUM", doc("DOCNUM"))
                    adapter.Fill(lines)
                End Using

                bcHeaders.Rows.Add(doc("DOCNUM"), doc("DOCTYPE"), doc("CUSTNUM"))
                For n As Integer = 0 To lines.Rows.Count - 1
                    bcLines.Rows.Add(doc("DOCNUM"), (n + 1) * CInt(Utils.line_inc), lines.Rows(n)("ITEMNUM"), lines.Rows(n)("QTY"))
                Next
                SaveBC(bcHeaders)
                SaveBC(bcLines)

                Using sent As New SqlCommand("UPDATE DOCHEADER SET SENT=1 WHERE DOCNUM=@DOCNUM", SQLConn)
                    sent.Parameters.AddWithValue("@DOCNUM", doc("DOCNUM"))
                    sent.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Sub RefreshItems(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("ITEMLIST", lastUpd, filter)
    End Sub

    Public Sub RefreshItemUOM(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("ITEMUOM", lastUpd, filter)
    End Sub

    Public Sub RefreshItemLocQty(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("ITEMLOCQTY", lastUpd, filter)
    End Sub

    Public Sub RefreshItemExpQty(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("ITEMEXPQTY", lastUpd, filter)
    End Sub

    Public Sub RefreshItemCrossReference(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("ITEMCROSSREF", lastUpd, filter)
    End Sub

    Public Sub RefreshItemVariants(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("ITEMVARIANT", lastUpd, filter)
    End Sub

    Public Sub RefreshComments(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("COMMENTS", lastUpd, filter)
    End Sub

    Public Sub RefreshCustomers(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("CUSTLIST", lastUpd, filter)
    End Sub

    Public Sub RefreshCustPriceGroup(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("CUSTPGRPCODE", lastUpd, filter)
    End Sub

    Public Sub RefreshLocations(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("LOCLIST", lastUpd, filter)
    End Sub

    Public Sub RefreshSalesReps(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("SLSREPLIST", lastUpd, filter)
    End Sub

    Public Sub RefreshSalesLineDiscount(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("SLSLINEDISC", lastUpd, filter)
    End Sub

    Public Sub RefreshHistory(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("SLSHIST", lastUpd, filter)
    End Sub

    Public Sub RefreshSalesPrices(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("ITEMPRICES", lastUpd, filter)
    End Sub

    Public Sub RefreshPaymentMethods(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("PAYMENTMETH", lastUpd, filter)
    End Sub

    Public Sub RefreshPaymentTerms(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("PAYMENTTERM", lastUpd, filter)
    End Sub

    Public Sub RefreshUOM(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("UOM", lastUpd, filter)
    End Sub

    Public Sub RefreshShipTos(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("SHIPTOLIST", lastUpd, filter)
    End Sub

    Public Sub RefreshShipAgents(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("SHIPAGENTS", lastUpd, filter)
    End Sub

    Public Sub RefreshShipMethods(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("SHIPMETH", lastUpd, filter)
    End Sub

    Public Sub RefreshReasonCodes(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("REASONCODES", lastUpd, filter)
    End Sub

    Public Sub RefreshTaxDetails(ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        RefreshTable("TAXDETAIL", lastUpd, filter)
    End Sub

    ''' <summary>
    ''' Copies BC's rows of the table that match the filter and changed after lastUpd (all of them
    ''' when lastUpd is Nothing, and then they replace the whole table) into IxriZo, keyed by the
    ''' first column, and records the time of this refresh as the table's last update.
    ''' </summary>
    Private Sub RefreshTable(ByVal table As String, ByVal lastUpd As Nullable(Of DateTime), ByVal filter As String)
        Dim refreshTime As DateTime = DateTime.Now
        Dim bc As DataTable = LoadBC(table)
        Dim rows = bc.Select(filter).Where(Function(r) Not lastUpd.HasValue OrElse CDate(r("LASTMODIFIED")) > lastUpd.Value)
        Dim key As String = bc.Columns(0).ColumnName
        Dim columns = bc.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray

        Using SQLConn As SqlConnection = Connect()
            If Not lastUpd.HasValue Then
                Using clear As New SqlCommand("DELETE FROM " & table, SQLConn)
                    clear.ExecuteNonQuery()
                End Using
            End If

            For Each row As DataRow In rows
                Using remove As New SqlCommand("DELETE FROM " & table & " WHERE " & key & "=@" & key, SQLConn)
                    remove.Parameters.AddWithValue("@" & key, row(key))
                    remove.ExecuteNonQuery()
                End Using
                Using insert As New SqlCommand("INSERT INTO " & table & " (" & String.Join(", ", columns) & ") VALUES (@" & String.Join(", @", columns) & ")", SQLConn)
                    For Each column As String In columns
                        insert.Parameters.AddWithValue("@" & column, row(column))
                    Next
                    insert.ExecuteNonQuery()
                End Using
            Next

            Using schedule As New SqlCommand("UPDATE REFRESHSCHEDULE SET LASTUPD=@LASTUPD WHERE TABLENAME=@TABLENAME", SQLConn)
                schedule.Parameters.AddWithValue("@LASTUPD", refreshTime)
                schedule.Parameters.AddWithValue("@TABLENAME", table)
                schedule.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function Connect() As SqlConnection
        Dim SQLConn As SqlConnection = Utils.ConnectDB
        If SQLConn Is Nothing Then Throw New InvalidOperationException("Could not connect to IxriZo database.")
        Return SQLConn
    End Function

    Private Shared Function BCFile(ByVal table As String) As String
        Return Path.Combine(Utils.BCinstance, Utils.BCcomp, table & ".xml")
    End Function

    Private Shared Function LoadBC(ByVal table As String) As DataTable
        Dim data As New DataSet
        data.ReadXml(BCFile(table), XmlReadMode.ReadSchema)
        Return data.Tables(table)
    End Function

    Private Shared Sub SaveBC(ByVal table As DataTable)
        table.DataSet.WriteXml(BCFile(table.TableName), XmlWriteMode.WriteSchema)
    End Sub

End Class
