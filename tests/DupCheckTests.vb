Imports EAI_Utils
Imports Xunit

<Collection("Database")>
Public Class DupCheckTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from emptied tables and
    ''' these three providers: 100 and 900 share sender code CCCS, while 200 is GEIC.
    ''' </summary>
    Public Sub New()
        Sql("DELETE FROM stock; DELETE FROM assignment_asap_pq; DELETE FROM salvage_provider; DELETE FROM cross_group_access; DELETE FROM alternate_stock")
        Sql("INSERT INTO salvage_provider VALUES (100, 'A', 'CCCS'), (200, 'B', 'GEIC'), (900, 'C', 'CCCS')")
    End Sub

    ' An assignment XML of the given element names and values.
    Private Function Assignment(ByVal ParamArray nameValues() As String) As String
        ' Values are inserted as given, with no XML escaping; for example, Assignment("VIN", "V1")
        ' gives "<ASSIGNMENT><VIN>V1</VIN></ASSIGNMENT>".
        Dim xml As String = "<ASSIGNMENT>"
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            xml &= "<" & nameValues(i) & ">" & nameValues(i + 1) & "</" & nameValues(i) & ">"
        Next
        Return xml & "</ASSIGNMENT>"
    End Function

    ' A stock (or, in assignment_asap_pq, a queued assignment) in the 20 columns funreturnval reads.
    Private Sub AddStock(ByVal table As String, ByVal vin As String, ByVal status As String, ByVal provider As Integer, ByVal currentYard As String, ByVal stockNumber As Integer, Optional ByVal lossType As String = "STD")
        ' The parent provider column is @p2 / 10, an integer division in SQLite (100 gives 10),
        ' which matches the parent that Check passes for the same provider.
        Sql("INSERT INTO " & table & " VALUES ('R-' || @p0, 'AE', @p0, @p1, 'FORD', 2005, 'F150', @p2, @p3, @p4, 'C-' || @p0, '', '', '', 0, @p2 / 10, @p5, '', '', 0)",
            vin, status, provider, currentYard, stockNumber, lossType)
    End Sub

    Private Function Check(ByVal xml As String, Optional ByVal provider As String = "100") As String
        ' The parent provider is derived by integer division: provider "100" gives "10" and "900"
        ' gives "90".
        Return New clsDupCheck().funreturnval(xml, provider, CStr(CInt(provider) \ 10))
    End Function

    <Fact>
    Public Sub AcceptsANewAssignmentOrASameProviderDuplicate()
        Assert.Equal("0|", Check(Assignment("SENDER", "CCCS", "VIN", "V0", "CLAIM_NO", "C0")))
        AddStock("stock", "V1", "OPN", 100, "Y1", 11111111)
        ' A duplicate owned by the same provider is accepted, and the reply carries the stock
        ' number and current yard, "11111111-Y1".
        Assert.Equal("0|11111111-Y1", Check(Assignment("SENDER", "CCCS", "VIN", "V1")))
    End Sub

    <Fact>
    Public Sub RefusesAnotherProvidersStockUnlessCrossGroupAccess()
        AddStock("stock", "V2", "OPN", 200, "Y2", 22222222)
        Dim xml As String = Assignment("SENDER", "CCCS", "VIN", "V2")
        Assert.Equal("-1|BRE - Cannot update the assignment, as the Stock belongs to another provider. Stock Number: 22222222 - Y2", Check(xml))
        Sql("INSERT INTO cross_group_access VALUES (100, 200)")
        ' With the row (100, 200) in cross_group_access, provider 100 may use provider 200's
        ' stock, and the reply carries only the yard.
        Assert.Equal("0|Y2", Check(xml))
        ' Cross-group access does not cover ASSIGNMENT_TYPE UPD: the same stock is refused again.
        Assert.Equal("-1|BRE - Cannot update the assignment, as the Stock belongs to another provider. Stock Number: 22222222 - Y2",
                     Check(Assignment("SENDER", "CCCS", "VIN", "V2", "ASSIGNMENT_TYPE", "UPD")))
    End Sub

    <Fact>
    Public Sub RefusesReservedProvidersAndTitleWorkOverAnAuction()
        AddStock("stock", "V4", "OPN", 900, "Y4", 44444444)
        ' Provider 900 is refused even for its own stock; the message names it as a reserved
        ' intake program.
        Assert.Equal("-1|BRE - Cannot update the assignment, as the Stock belongs to salvage_provider_id=900 - Reserved Intake Program. Stock Number: 44444444 - Y4",
                     Check(Assignment("SENDER", "CCCS", "VIN", "V4"), "900"))
        AddStock("stock", "V6", "OPN", 100, "Y6", 66666666)
        ' A TTL (title-work) assignment over an existing OPN stock of the same provider is
        ' refused.
        Assert.Equal("-1|BRE - Title-work only assignment invalid. Auction assignment already received. Stock Number: 66666666 - Y6",
                     Check(Assignment("SENDER", "CCCS", "VIN", "V6", "ASSIGNMENT_TYPE", "TTL")))
    End Sub

    <Fact>
    Public Sub FindsQueuedAssignmentsAndMissingFarmStock()
        AddStock("assignment_asap_pq", "V8", "Q", 100, "Q8", 0)
        ' A match found only in assignment_asap_pq is accepted, and the reply carries the queued
        ' row's yard, Q8.
        Assert.Equal("0|Q8", Check(Assignment("SENDER", "CCCS", "VIN", "V8")))
        ' A FARM assignment whose stock number matches nothing returns a reply starting "R||"
        ' instead of the 0 or -1 forms.
        Assert.Equal("R||Update assignment information does not match previous assignment,Stock Number: 12345678",
                     Check(Assignment("SENDER", "FARM", "STOCK_NUMBER", "12345678")))
    End Sub

    <Fact>
    Public Sub ReadsTheAssignmentXml()
        Sql("INSERT INTO alternate_stock VALUES ('ALT-9', 7, '98765432')")
        ' Reads the most recently logged Get_Dup_Stock call, so each check below is judged by the
        ' arguments that call received.
        Dim lastCall As Func(Of String) = Function() CStr(Sql("SELECT message FROM eai_log WHERE message LIKE 'EAI Dupl - Get_Dup_Stock sql = %' ORDER BY id DESC LIMIT 1"))
        ' The company code comes from the CODE attribute of INS_CO_CD, and the two-digit year 05
        ' becomes 2005. The eleven-digit stock number 12312345678 is split into its last eight
        ' digits, '12345678', and the leading '123'.
        Check("<ASSIGNMENT><INS_CO_CD CODE=""AE""/><VIN>unknown</VIN><VEH_YEAR>05</VEH_YEAR><STOCK_NUMBER>12312345678</STOCK_NUMBER></ASSIGNMENT>")
        Assert.StartsWith("EAI Dupl - Get_Dup_Stock sql = usp_EAI_Get_Dup_Stock 'AE','','2005',", lastCall())
        Assert.Contains(",'12345678','123',", lastCall())
        ' The year 98 becomes 1998, and "45-87654321" splits at the dash into '87654321' and '45'.
        Check(Assignment("VEH_YEAR", "98", "STOCK_NUMBER", "45-87654321"))
        Assert.Contains("'','1998',", lastCall())
        Assert.Contains(",'87654321','45',", lastCall())
        ' ALT-9 is not a number, so it is looked up in alternate_stock, which gives the stock
        ' number '98765432' and the prefix '7'.
        Check(Assignment("STOCK_NUMBER", "ALT-9"))
        Assert.Contains(",'98765432','7',", lastCall())
        ' An assignment that is no XML answers with the error, not Nothing.
        Assert.StartsWith("-1|TE - Dup Check Error: ", Check("<ASSIGNMENT>"))
    End Sub
End Class
