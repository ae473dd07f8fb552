Imports System.Configuration

Namespace EAI_Utils

''' <summary>
''' Decides whether an incoming assignment XML matches an existing stock record and turns that into
''' a pipe-delimited verdict string; the two database lookups feed one shared set of local fields
''' that later rule stages read.
''' </summary>
Public Class clsDupCheck
    ''' <summary>
    ''' Shared by all methods of the class for debug traces and error logging.
    ''' </summary>
    Public Log As New clsLog4Net
    ''' <summary>
    ''' Parses the XML, normalises stock number, VIN and year, runs the duplicate lookups, copies
    ''' the returned row into locals, then applies rule stages in order. Each stage mostly runs only
    ''' while strNODB_return is still empty. Results start with "0|" (accept), "-1|" (reject with a
    ''' BRE or TE message), "R|", "F|" or "-0|", usually followed by a yard stock value. The ESUR
    ''' stage near the end can override an earlier verdict.
    ''' </summary>
    Public Function funreturnval(ByVal standard_xml As String, ByVal strSalvageProviderId As String, ByVal strParentSalvageProviderId As String) As String
        Dim strDBstring As String
        Dim strAssignment As String
        Dim strDBsystem As String = ""
        Dim strClaimNum As String
        Dim strSuffix As String
        Dim strClaimantID As String
        Dim strSalvageLossType As String
        Dim strSQL As String
        Dim strVIN As String
        Dim strVehicleYear As String
        Dim strVehicleMake As String
        Dim strVehicleModel As String
        Dim strPriorAssignmentCode As String
        Dim strStockNum As String
        Dim strStockNumDigits As String
        Dim strAlternateStock As String
        Dim strPolicyNo As String
        Dim strRecoveredTheft As String
        Dim strCurrentYard As String = ""
        Dim strCurrentSalvageProviderId As String
        Dim strParentAssignmentSalvageProviderId As String
        Dim strDupYard As String
        Dim strDupStatus As String
        Dim strDupSalvageLossType As String
        Dim strReference_number As String
        Dim strDupReserveStockNumber As String
        Dim strDupVin As String
        Dim strDupSalvageProviderId As String
        Dim strDupParentSalvageProviderId As String
        Dim strDupClaimNum As String
        Dim strDupRecoveredTheft As String
        Dim strDupField12 As String
        Dim strDupField13 As String
        Dim strDupField17 As String
        Dim strDupField18 As String
        Dim strOn_Hold As String
        Dim bol_Hold As Boolean

        Dim strNODB_return As String
        Dim ds As New DataSet
        Dim strVehicle_Make As String
        Dim strVehicle_Model As String
        Dim objYARD As EAI_Utils.clsDBcalls
        Dim strAltStockNumber As String
        Dim xDoc As New Xml.XmlDocument
        Dim strVehicle_Year As String
        Dim strResponseYard As String
        Dim dr As DataRow
        Dim drAsap As DataRow
        Dim strSenderSQL As String = ""
        Dim strSender As String
        Dim blmSameVIN As Boolean
        Dim blnsameC As Boolean
        Dim intSenderResponseCount As Integer
        Dim strYardCode As String
        Dim blnSalvage_providerAllowsCrossGroupAccess As Boolean
        Dim blmSameProvider As Boolean


        Try

            Log.LogDebug("EAI_Utils:  At beginning of funreturnval ")

            'Load Input XML string into a XML Document Object
            xDoc.LoadXml(standard_xml)

            ' Only the first four characters, upper-cased, are kept, so later tests compare
            ' against four-letter codes such as "AASC", "FARM" or "CCCS".
            strSender = UCase(Left(funReturnNodeValue(xDoc, "//SENDER"), 4))

            strYardCode = funReturnNodeValue(xDoc, "//INS_CO_CD")

            strAltStockNumber = funReturnNodeValue(xDoc, "//STOCK_NUMBER")

            strAlternateStock = ""

            strStockNumDigits = ""

            ' Splits a supplied stock number into a numeric prefix (strStockNumDigits) and a
            ' remaining part (strAlternateStock). Both stay "" when no stock number is given or it
            ' cannot be parsed. Both are passed to usp_EAI_Get_Dup_Stock.
            If Len(Trim(strAltStockNumber)) > 0 Then

                Log.LogDebug("EAI Dupl - In Stock Number = " & strAltStockNumber)

                'gets alternate stock key 
                'check the alternate stock table to get the corresponding original stock number
                strSQL = "usp_EAI_Get_Alternate_Stock '" & funEscapeSql(strAltStockNumber) & "'," & "''"

                objYARD = New EAI_Utils.clsDBcalls
                ' The lookup is expected to return "prefix-stock"; an empty result falls through
                ' to parsing the input itself.
                strResponseYard = objYARD.funReturnScalar(strSQL)


                If Len(strResponseYard) > 0 Then

                    ' For a response of "012-45678901", CLng drops the leading zero, giving digits
                    ' "12" and stock "45678901". A response without "-" makes index (1) throw, and
                    ' the outer Catch turns that into a TE result.
                    strStockNumDigits = CLng(Split(Trim(strResponseYard), "-")(0))
                    strAlternateStock = Split(Trim(strResponseYard), "-")(1)

                    Log.LogDebug("EAI Dupl - Alternate Stock Number = " & strResponseYard)

                Else

                    'Not Found - Use Stock Number
                    If IsNumeric(Trim(strAltStockNumber)) Then
                        ' it might be an alternate stock number without the stock prefix
                        If Len(Trim(strAltStockNumber)) = 11 Then

                            strStockNumDigits = CLng(Left(Trim(strAltStockNumber), 3))
                            strAlternateStock = Right(Trim(strAltStockNumber), 8)

                        Else

                            ' Any other all-numeric input is taken whole as the stock, with prefix
                            ' 0.
                            strStockNumDigits = 0
                            strAlternateStock = Trim(strAltStockNumber)

                        End If

                    Else
                        ' A non-numeric input is split only when it has a hyphen and both sides
                        ' are numeric: "12-345" gives digits "12" and stock "345". "A-1" leaves
                        ' both values empty.
                        If InStr(strAltStockNumber, "-") > 0 Then
                            If Len(Split(Trim(strAltStockNumber), "-")(1)) > 0 Then
                                If Len(Split(Trim(strAltStockNumber), "-")(1)) > 0 Then
                                    If IsNumeric(Split(Trim(strAltStockNumber), "-")(0)) And IsNumeric(Split(Trim(strAltStockNumber), "-")(1)) Then
                                        strStockNumDigits = CLng(Split(Trim(strAltStockNumber), "-")(0))
                                        strAlternateStock = Split(Trim(strAltStockNumber), "-")(1)

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If

            strClaimantID = funReturnNodeValue(xDoc, "//CLAIMANT_ID")

            strClaimNum = funReturnNodeValue(xDoc, "//CLAIM_NO")

            strReference_number = funReturnNodeValue(xDoc, "//REFERENCE_NUMBER")

            strSuffix = funReturnNodeValue(xDoc, "//CLAIM_SUFFIX")

            strPolicyNo = funReturnNodeValue(xDoc, "//POLICY_NO")

            strRecoveredTheft = funReturnNodeValue(xDoc, "//RECOVERED_THEFT")

            strSalvageLossType = fnConvertLossType(funReturnNodeValue(xDoc, "//LOSS_CAUSE"))

            strAssignment = funReturnNodeValue(xDoc, "//ASSIGNMENT_TYPE")  ' Get the code for Assignment Type.

            ' A missing assignment type is treated as a standard new assignment, so the PQ
            ' duplicate check below runs for it.
            If Len(strAssignment) = 0 Then

                strAssignment = "STD"

            End If

            strVehicleMake = UCase(Trim(funReturnNodeValue(xDoc, "//VEH_MAKE")))

            strVehicleModel = UCase(Trim(funReturnNodeValue(xDoc, "//VEH_MODEL")))

            strVIN = UCase(Trim(funReturnNodeValue(xDoc, "//VIN")))

            ' Placeholder VINs are blanked so they are sent as an empty VIN rather than matched
            ' literally.
            If strVIN = "UNKNOWN" Or strVIN = "UNK" Then

                strVIN = ""

            End If

            '' Format the vehicle year into 4 digits

            strVehicleYear = funReturnNodeValue(xDoc, "//VEH_YEAR")

            ' A two-digit year is placed in the century that keeps it no more than one year past
            ' the current year. "05" becomes "2005", while "99" becomes "1999". Values of 100 or
            ' more pass through CLng, so " 2015 " becomes "2015". Non-numeric years become "".
            If strVehicleYear <> "" Then

                If IsNumeric(strVehicleYear) Then

                    If CLng(strVehicleYear) < 100 Then

                        If CInt(strVehicleYear) + 2000 > CInt(DatePart(DateInterval.Year, DateTime.Now)) + 1 Then

                            strVehicleYear = CLng(strVehicleYear) + 1900

                        Else

                            strVehicleYear = CLng(strVehicleYear) + 2000

                        End If

                    Else

                        strVehicleYear = CLng(strVehicleYear)

                    End If

                Else

                    strVehicleYear = ""

                End If

            End If

            '' Call the Dup Check logic for this provider
            strCurrentSalvageProviderId = strSalvageProviderId
            strParentAssignmentSalvageProviderId = strParentSalvageProviderId

            Dim blnDuplicateASAP_PQ As Boolean = False 'set to false initially

            '   * Checking for Duplicates for ASSIGNMENT_ASAP_PQ Only for New Assignments
            If strAssignment <> "UPD" And strAssignment <> "CAN" Then
                strDBsystem = ConfigurationManager.ConnectionStrings("ConDB_CSAToday").ToString
                strSQL = "usp_EAI_ASSIGNMENT_ASAP_PQ_DUP_CHECK '" & funEscapeSql(strCurrentSalvageProviderId) & "','" & funEscapeSql(strClaimNum) & "','" & funEscapeSql(strVIN)
                strSQL = strSQL & "','" & funEscapeSql(strVehicleYear) & "','" & funEscapeSql(strVehicleMake) & "','" & funEscapeSql(strVehicleModel) & "','" & funEscapeSql(strPolicyNo) & "','" & funEscapeSql(strClaimantID) & "'"

                Log.LogDebug("EAI Dupl - ASSIGNMENT_ASAP_PQ_DUP_CHECK sql = " & strSQL)

                objYARD = New EAI_Utils.clsDBcalls
                ds = objYARD.funReturnDataSet(strDBsystem, strSQL)

                ' Any returned row counts as a duplicate by default.
                If ds.Tables(0).Rows.Count > 0 Then
                    blnDuplicateASAP_PQ = True
                End If

                ' For FARM and HEAR with a supplied stock number, a PQ row counts only when its
                ' column 8 equals that stock. A mismatch clears the flag so the APS lookup below
                ' still runs.
                If ds.Tables(0).Rows.Count > 0 And (strSender = "FARM" Or strSender = "HEAR") And (strAlternateStock.Length > 0 And strAlternateStock <> "0") Then
                    blnDuplicateASAP_PQ = False
                    drAsap = ds.Tables(0).Rows(0)
                    If Not IsDBNull(drAsap(8)) And Not IsNothing(drAsap(8)) Then
                        strCurrentYard = drAsap(8)
                    End If
                    If strCurrentYard = strAlternateStock Then
                        blnDuplicateASAP_PQ = True
                    End If
                End If
            End If

            ' Runs the APS lookup when the PQ check found nothing or was skipped. Tables.Count = 0
            ' covers UPD and CAN. Otherwise ds keeps the PQ rows, which the loop below reads with
            ' the same column positions.
            If (ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0) Or blnDuplicateASAP_PQ = False Then

                strDBsystem = ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString

                ' Parameter order must match the procedure's signature. The trailing '0' is a
                ' fixed final argument before any optional provider responses.
                strSQL = "usp_EAI_Get_Dup_Stock '" & funEscapeSql(strYardCode) & "','" & funEscapeSql(strVIN) & "','" & funEscapeSql(strVehicleYear) & "','" & funEscapeSql(strVehicleMake) & "','" & funEscapeSql(strVehicleModel) & "','" & funEscapeSql(strPolicyNo) & "','" & funEscapeSql(strClaimNum) & "','" & funEscapeSql(strSuffix) & "','" & funEscapeSql(strClaimantID) & "','" & funEscapeSql(strCurrentSalvageProviderId) & "','" & funEscapeSql(strParentAssignmentSalvageProviderId) & "','" & funEscapeSql(strAlternateStock) & "','" & funEscapeSql(strStockNumDigits) & "','" & funEscapeSql(strReference_number) & "','0'"

                Dim strProviderResponse As String

                ' Up to five SALVAGE_PROVIDER_RESPONSES children are appended as extra quoted
                ' arguments, and only those whose content contains "|". With seven children, only
                ' the first five are examined, and any without "|" add nothing.
                If Not xDoc.SelectSingleNode("//SALVAGE_PROVIDER_RESPONSES") Is Nothing Then
                    intSenderResponseCount = xDoc.SelectSingleNode("//SALVAGE_PROVIDER_RESPONSES").ChildNodes.Count
                End If
                If intSenderResponseCount > 0 Then
                    Dim intIndex As Integer
                    For intIndex = 0 To (Math.Min(intSenderResponseCount, 5) - 1)
                        If InStr(xDoc.SelectSingleNode("//SALVAGE_PROVIDER_RESPONSES").ChildNodes(intIndex).InnerXml, "|") > 0 Then
                            strProviderResponse = UCase(xDoc.SelectSingleNode("//SALVAGE_PROVIDER_RESPONSES").ChildNodes(intIndex).InnerXml)
                            ' Responses are upper-cased and have quotes turned into &apos; rather
                            ' than doubled, so "O'NEIL|X" is sent as "O&apos;NEIL|X".
                            strSQL = strSQL & ",'" & funReplaceSingleQuot(strProviderResponse) & "'"
                        End If
                    Next
                End If
                Log.LogDebug("EAI Dupl - Get_Dup_Stock sql = " & strSQL)

                If Not objYARD Is Nothing Then objYARD = Nothing

                objYARD = New EAI_Utils.clsDBcalls

                ds = objYARD.funReturnDataSet(strDBsystem, strSQL)

            End If


            Log.LogDebug("ds.Tables.Count = " & ds.Tables.Count)
            If ds.Tables.Count > 0 Then

                ' Each row overwrites the same locals, so after the loop they hold the last row's
                ' values. A NULL column keeps whatever an earlier row put there. A row whose
                ' column 0 is NULL sets the reserve stock to "" and skips its other columns.
                For Each drDup As DataRow In ds.Tables(0).Rows

                    If IsDBNull(drDup(0)) Or IsNothing(drDup(0)) Then

                        strDupReserveStockNumber = ""

                    Else

                        If Not IsDBNull(drDup(0)) And Not IsNothing(drDup(0)) Then

                            strDupReserveStockNumber = drDup(0)

                        End If

                        If Not IsDBNull(drDup(1)) And Not IsNothing(drDup(1)) Then

                            strDupYard = drDup(1)

                        End If

                        If Not IsDBNull(drDup(2)) And Not IsNothing(drDup(2)) Then

                            strDupVin = UCase(Trim(drDup(2)))

                        End If

                        If Not IsDBNull(drDup(3)) And Not IsNothing(drDup(3)) Then

                            strDupStatus = drDup(3)

                        End If

                        If Not IsDBNull(drDup(4)) And Not IsNothing(drDup(4)) Then

                            strVehicle_Make = UCase(Trim(drDup(4)))

                        End If

                        If Not IsDBNull(drDup(5)) And Not IsNothing(drDup(5)) Then

                            strVehicle_Year = drDup(5)

                        End If

                        If Not IsDBNull(drDup(6)) And Not IsNothing(drDup(6)) Then

                            strVehicle_Model = UCase(Trim(drDup(6)))

                        End If

                        If Not IsDBNull(drDup(7)) And Not IsNothing(drDup(7)) Then

                            strDupSalvageProviderId = drDup(7)

                        End If

                        If Not IsDBNull(drDup(8)) And Not IsNothing(drDup(8)) Then

                            strCurrentYard = drDup(8)

                        End If

                        If Not IsDBNull(drDup(9)) And Not IsNothing(drDup(9)) Then

                            strStockNum = drDup(9)

                        End If

                        If Not IsDBNull(drDup(10)) And Not IsNothing(drDup(10)) Then

                            strDupClaimNum = drDup(10)

                        End If

                        If Not IsDBNull(drDup(11)) And Not IsNothing(drDup(11)) Then

                            strPriorAssignmentCode = drDup(11)

                        End If

                        If Not IsDBNull(drDup(12)) And Not IsNothing(drDup(12)) Then

                            strDupField12 = drDup(12)

                        End If

                        If Not IsDBNull(drDup(13)) And Not IsNothing(drDup(13)) Then

                            strDupField13 = drDup(13)

                        End If

                        If Not IsDBNull(drDup(14)) And Not IsNothing(drDup(14)) Then

                            strDupRecoveredTheft = drDup(14)

                        End If

                        If Not IsDBNull(drDup(15)) And Not IsNothing(drDup(15)) Then

                            strDupParentSalvageProviderId = drDup(15)

                        End If

                        If Not IsDBNull(drDup(16)) And Not IsNothing(drDup(16)) Then

                            strDupSalvageLossType = drDup(16)

                        End If

                        If Not IsDBNull(drDup(17)) And Not IsNothing(drDup(17)) Then

                            strDupField17 = drDup(17)

                        End If

                        If Not IsDBNull(drDup(18)) And Not IsNothing(drDup(18)) Then

                            strDupField18 = drDup(18)

                        End If

                        If Not IsDBNull(drDup(19)) And Not IsNothing(drDup(19)) Then

                            strOn_Hold = drDup(19)

                        End If

                    End If

                Next

                ' An empty strNODB_return means "no verdict yet". The later stages rely on this
                ' marker.
                strNODB_return = ""

                strDBstring = ""
                ' Builds a trace of the SQL, a pipe, and the twenty row columns in position order;
                ' it is only logged.
                strDBstring = strSQL & "|"
                strDBstring = strDBstring & strDupReserveStockNumber & ","
                strDBstring = strDBstring & strDupYard & ","
                strDBstring = strDBstring & strDupVin & ","
                strDBstring = strDBstring & strDupStatus & ","
                strDBstring = strDBstring & strVehicle_Make & ","
                strDBstring = strDBstring & strVehicle_Year & ","
                strDBstring = strDBstring & strVehicle_Model & ","
                strDBstring = strDBstring & strDupSalvageProviderId & ","
                strDBstring = strDBstring & strCurrentYard & ","
                strDBstring = strDBstring & strStockNum & ","
                strDBstring = strDBstring & strDupClaimNum & ","
                strDBstring = strDBstring & strPriorAssignmentCode & ","
                strDBstring = strDBstring & strDupField12 & ","
                strDBstring = strDBstring & strDupField13 & ","
                strDBstring = strDBstring & strDupRecoveredTheft & ","
                strDBstring = strDBstring & strDupParentSalvageProviderId & ","
                strDBstring = strDBstring & strDupSalvageLossType & ","
                strDBstring = strDBstring & strDupField17 & ","
                strDBstring = strDBstring & strDupField18 & ","
                strDBstring = strDBstring & strOn_Hold

                Log.LogDebug(strDBstring)

            Else

                ' With no result table the verdict is immediate acceptance, so every stage guarded
                ' by an empty result is skipped.
                strNODB_return = "0" & "|"

            End If

            ' When a duplicate stock exists, its provider's sender code is fetched. An update sent
            ' by a different sender is rejected immediately. VB compares Nothing as equal to "",
            ' so this block is skipped when no row was read.
            If strDupReserveStockNumber <> "" Then
                If Not objYARD Is Nothing Then objYARD = Nothing
                objYARD = New EAI_Utils.clsDBcalls
                strDBsystem = ConfigurationManager.ConnectionStrings("ConDB_APS").ToString
                strSQL = "usp_EAI_Get_Sender_From_Id " & Convert.ToInt32(strDupSalvageProviderId)
                ds = objYARD.funReturnDataSet(strDBsystem, strSQL)
                If ds.Tables(0).Rows.Count > 0 Then
                    dr = ds.Tables(0).Rows(0)
                    strSenderSQL = dr(0)
                End If
                If strSenderSQL.ToUpper <> strSender.ToUpper And strAssignment = "UPD" Then
                    strNODB_return = "-1|" & "BRE - Cannot update the assignment, as the Stock belongs to another provider. Stock Number: "

                    strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                End If

            End If

            ' No verdict and no reserve stock. A quote-status duplicate is accepted with the
            ' existing stock. Otherwise a supplied stock number that matched nothing is rejected
            ' for CCCS/AE and FARM/HEAR, and anything else is accepted plainly.
            If strNODB_return = "" And strDupReserveStockNumber = "" Then

                '   * If the Status is "Q" then lets change the stock number to include the 
                '   * Assigned Salvage Provider ID
                '   * The reason for doing this is that the state will send us a 3rd Party Quote request with the same
                '   * Reference Number that could fall under the duplicate logic
                If strDupStatus = "Q" Then

                    ' A stock number of 0 yields only the yard value. Otherwise stock "57" with
                    ' yard "AB12" yields "0|57-AB12".
                    If Trim(strStockNum) = 0 Then

                        strNODB_return = "0" & "|" & strCurrentYard

                    Else

                        strNODB_return = "0" & "|" & strStockNum & "-" & strCurrentYard

                    End If

                Else
                    If strSender = "CCCS" And strYardCode = "AE" And strAlternateStock.Length > 0 And strAlternateStock <> "0" Then
                        strNODB_return = "R||Cannot Update the assignment, Stock number provided not found"

                    ElseIf (strSender = "FARM" Or strSender = "HEAR") And (strAlternateStock.Length > 0 And strAlternateStock <> "0") Then
                        strNODB_return = "R||Update assignment information does not match previous assignment,Stock Number: " & strAlternateStock
                    Else

                        strNODB_return = "0" & "|"
                    End If
                End If

            End If

            '' On Hold Check
            If strNODB_return = "" Then

                ' On-hold is compared numerically, so "1" sets the flag and any other number
                ' clears it.
                If strOn_Hold = 1 Then

                    bol_Hold = True

                Else

                    bol_Hold = False

                End If

                If strDupVin = strVIN Then
                    blmSameVIN = True
                Else
                    blmSameVIN = False
                End If


                ' Make, year and model must all match. An input year "05" was normalised to "2005"
                ' above, so it can equal a stored "2005".
                If strVehicleMake = strVehicle_Make And strVehicleYear = strVehicle_Year And strVehicleModel = strVehicle_Model Then

                    blnsameC = True

                Else

                    blnsameC = False

                End If

                blmSameProvider = False

                ' Matching provider ids, matching parent ids, or a quote status all count as the
                ' same provider. Otherwise the database decides whether both providers belong to
                ' the same company; only a scalar of 1 counts.
                If strDupSalvageProviderId = strCurrentSalvageProviderId Or strDupParentSalvageProviderId = strParentAssignmentSalvageProviderId Or strDupStatus = "Q" Then
                    ' If the sender and assigned provider is same then no need to check if they belong to the same account group
                    blmSameProvider = True

                Else

                    strSQL = "usp_EAI_Assignment_Providers_SameCompany '" & funEscapeSql(strCurrentSalvageProviderId) & "', '" & funEscapeSql(strDupSalvageProviderId) & "'"
                    objYARD = New EAI_Utils.clsDBcalls
                    If objYARD.funReturnScalar(strSQL) = 1 Then
                        ' The sender and assigned provider belong to the same company
                        blmSameProvider = True
                    Else
                        blmSameProvider = False
                    End If

                End If

            End If

            If strNODB_return = "" Then

                ' This "0|" is provisional: the If/Else that follows can replace it, and it
                ' survives only when none of those branches assigns.
                If strDupRecoveredTheft = 1 Or (strDupSalvageLossType = "TTL" And strAssignment <> "TTL") Then

                    strNODB_return = "0" & "|"

                End If

                '' Do we want to authorize a cross account group access if we are updating an assignment and the existing
                '' status is closed

                If strSender <> "AASC" And strAssignment = "UPD" And strDupStatus = "CLO" Then

                    strNODB_return = "F|" & strCurrentYard

                Else

                    If (strSender = "AASC" Or strSender = "CCCS" Or strSender = "GEIC" Or strSender = "HEAR" Or strSender = "FARM") And strDupRecoveredTheft = 1 Then

                        strNODB_return = "R|" & strCurrentYard

                    Else
                        ' Only AASC can have duplicate stock number with recovered theft status but the closed and stolen final cannot have duplicate assignments with recovered theft
                        If (strDupStatus = "CLO" Or strDupStatus = "STLF") And strSender = "AASC" Then

                            strNODB_return = "R|" & strCurrentYard
                        Else

                            If strSender <> "AASC" And strAssignment = "UPD" Then

                                strNODB_return = "0" & "|" & strCurrentYard

                            End If

                        End If

                    End If

                End If

            End If

            If strNODB_return = "" Then


                ' A closed or settled stock hit by a new, non-update assignment is handled by the
                ' branch below. Every other case goes to the Else branch further down.
                If (strDupStatus = "CLO" Or strDupStatus = "STLF") And strAssignment <> "UPD" Then

                    ' The stock has been closed already or settled already. Can't do anything on this
                    If Not blmSameProvider Then ' If the assignment is by a different provider then just let it thru for now, else prevent the update
                        ' A supplied stock number from a different provider needs cross-group
                        ' permission. The call reuses objYARD with whichever connection string
                        ' strDBsystem last held.
                        If Len(strAlternateStock) > 0 Then 'If there is a stock number in the Assignment Record there is already an existing record in the database
                            strSQL = "usp_SalvageProviderAllowsCrossGroupAccess '" & funEscapeSql(strCurrentSalvageProviderId) & "','" & funEscapeSql(strDupSalvageProviderId) & "'"
                            Log.LogDebug(strSQL)
                            blnSalvage_providerAllowsCrossGroupAccess = CType(objYARD.funReturnScalar(strDBsystem, strSQL), Boolean)
                            If blnSalvage_providerAllowsCrossGroupAccess Then

                                strNODB_return = "0" & "|" & strCurrentYard

                            Else
                                strNODB_return = "-1|" & "BRE - Cannot update the assignment, as the Stock belongs to another provider. Stock Number: "

                                strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                            End If

                        Else
                            ' With no supplied stock the new assignment is allowed through. The
                            ' status, parent ids and hold flag are logged.
                            strNODB_return = "0" & "|"
                            strDBstring = ""
                            strDBstring = "db_Status_Code = " & strDupStatus & ", " & strParentAssignmentSalvageProviderId & ", " & strDupParentSalvageProviderId & ", " & bol_Hold
                            Log.LogDebug(strDBstring)
                        End If

                    Else
                        ' A provider is only allowed a single formal estimate. The exception to this rule are providers 
                        '      * uploading non-VRT files. The State of LA will have duplicate reference numbers per provider.

                        If bol_Hold Then
                            If strDupSalvageLossType = "STD" And strAssignment = "TTL" Then
                                strNODB_return = "-1|" & "BRE - Title work only assignment invalid. Vehicle already sold. Stock Number: "
                                strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                            Else

                                ' will return the error message here this can happen only when assignment type is std
                                strNODB_return = "-1|" & "BRE - Cannot update the assignment, as the Salvage status is Closed or Settled. Status: "
                                strNODB_return = strNODB_return & strDupStatus & ", Stock Number: " & strStockNum & " - " & strCurrentYard

                            End If

                        ElseIf Trim(strAlternateStock) = "" And blmSameVIN And (strDupSalvageLossType = "STD" And strAssignment = "TTL") Then
                            ' the dupcheck is on the provider initiated assignment and check if the stock is duplicate with vin num
                            strNODB_return = "-1|" & "BRE - Title work only assignment invalid. Vehicle already sold. Stock Number: "
                            strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                        ElseIf Trim(strAlternateStock) = Trim(strCurrentYard) Then

                            ' will return the error message here this can happen only when assignment type is std
                            strNODB_return = "-1|" & "BRE - Cannot update the assignment, as the Salvage status is Closed or Settled. Status: "
                            strNODB_return = strNODB_return & strDupStatus & ", Stock Number: " & strStockNum & " - " & strCurrentYard

                        Else

                            strNODB_return = "0" & "|"
                            strDBstring = ""
                            strDBstring = "db_Status_Code = " & strDupStatus & ", " & strParentAssignmentSalvageProviderId & ", " & strDupParentSalvageProviderId & ", " & bol_Hold
                            Log.LogDebug(strDBstring)
                        End If

                    End If

                Else
                    ' This branch covers an open stock, or any update. A different provider cannot
                    ' turn an existing STD into title-only work; otherwise cross-group permission
                    ' decides.
                    If Not (blmSameProvider) Then

                        ' we check if the provider is allowed to cross account group access
                        If strDupSalvageLossType = "STD" And strAssignment = "TTL" Then
                            strNODB_return = "-1|" & "BRE - Title-work only assignment invalid. Auction assignment already received. Stock Number: "
                            strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                        Else
                            strSQL = "usp_SalvageProviderAllowsCrossGroupAccess '" & funEscapeSql(strCurrentSalvageProviderId) & "','" & funEscapeSql(strDupSalvageProviderId) & "'"
                            Log.LogDebug(strSQL)
                            blnSalvage_providerAllowsCrossGroupAccess = CType(objYARD.funReturnScalar(strDBsystem, strSQL), Boolean)
                            If blnSalvage_providerAllowsCrossGroupAccess Then

                                strNODB_return = "0" & "|" & strCurrentYard

                            Else
                                strNODB_return = "-1|" & "BRE - Cannot update the assignment, as the Stock belongs to another provider. Stock Number: "
                                strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                            End If

                        End If

                    Else

                        '' Is this a Title Only Assignment
                        If strDupSalvageLossType = "STD" And strAssignment = "TTL" Then
                            strNODB_return = "-1|" & "BRE - Title-work only assignment invalid. Auction assignment already received. Stock Number: "
                            strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                        Else
                            If bol_Hold = False Then ' If the assignment is not on hold

                                If Trim(strAlternateStock) = "" Then

                                    ' With no supplied stock and a different VIN, the result
                                    ' starts with "-0|" followed by the existing stock and yard.
                                    If blmSameVIN = False Then

                                        strNODB_return = "-0|"
                                        strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                                    End If

                                Else

                                    If Trim(strAlternateStock) = Trim(strCurrentYard) Then

                                        ' Rejected only when both the VIN and the make/year/model
                                        ' differ. Any cases left unset here fall to the final
                                        ' stage.
                                        If blmSameVIN = False And blnsameC = False Then

                                            strNODB_return = "-1|" & "BRE- Claim information does not match with previous assignment, Stock Number: "
                                            strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            End If

            If strNODB_return = "" Then

                ' 5/8/2014 - Adding the ability to exclude certain salvage providers from being compared against during 
                ' the duplicate check logic.
                Dim no_update_sp As String = ConfigurationManager.AppSettings("No_Update_SP")
                ' No_Update_SP is a comma-separated list of provider ids, compared numerically.
                ' With "12, 40", the entry " 40" converts to 40 and matches a duplicate provider
                ' "40".
                Dim arrNoUpdateSP As String() = no_update_sp.Split(","c)
                Dim intSP As String
                Dim bolFound As Boolean = False
                For Each intSP In arrNoUpdateSP
                    If CLng(strDupSalvageProviderId) = CLng(intSP) Then
                        bolFound = True
                        Exit For
                    End If
                Next

                If bolFound Then

                    ' This provider is excluded, don't let them update anything with a duplicate
                    strNODB_return = "-1|" & "BRE - Cannot update the assignment, as the Stock belongs to salvage_provider_id=" & strDupSalvageProviderId & " - Reserved Intake Program. Stock Number: "
                    strNODB_return = strNODB_return & strStockNum & " - " & strCurrentYard

                Else

                    ' Same result forms as the quote-status case: "0|yard", or "0|stock-yard".
                    If Trim(strStockNum) = 0 Then

                        strNODB_return = "0" & "|" & strCurrentYard

                    Else

                        strNODB_return = "0" & "|" & strStockNum & "-" & strCurrentYard
                    End If
                End If

            End If

            ' This stage runs after all others and replaces their verdict whenever the duplicate
            ' has a status or recovered-theft value.
            If strSender = "ESUR" Then

                If strDupStatus <> "" Or strDupRecoveredTheft <> "" Then

                    ' Contains also matches longer codes that include "CLO" or "CAN". A closed,
                    ' cancelled or recovered-theft duplicate is accepted. An open one is rejected
                    ' only when the VIN is the same.
                    If Not (strDupStatus.Contains("CLO") Or strDupStatus.Contains("CAN") Or strDupRecoveredTheft = 1) Then

                        If strDupVin = strVIN Then

                            strNODB_return = "-1|" & "BRE- Cannot update the assignment, as the vin: " + strVIN + " belongs to another claim :" + strDupClaimNum

                        Else


                            strNODB_return = "0" & "|" & strCurrentYard
                        End If

                    Else

                        strNODB_return = "0" & "|"

                    End If

                End If

            End If

            funreturnval = strNODB_return

        Catch ex As Exception

            Log.LogError("TE - Dup Check Error: " & ex.Message & " " & ex.StackTrace)
            ' Any exception returns the same "-1|" prefix as a business rejection, but tagged TE
            ' instead of BRE.
            funreturnval = "-1|" & "TE - Dup Check Error: " & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Returns the first node matching the XPath, using InnerXml, so entities arrive escaped and
    ''' are decoded below. A missing node throws on the null result and comes back as "".
    ''' </summary>
    Private Function funReturnNodeValue(ByRef xDOC As Xml.XmlDocument, ByVal strNodename As String) As String

        Try

            Dim strValue As String = xDOC.SelectSingleNode(strNodename).InnerXml

            'if blank, try getting it from the attributes
            If Len(strValue) = 0 Then
                ' An empty element falls back to its first attribute, but only when that attribute
                ' is named CODE in any case: <LOSS_CAUSE code="COL"/> gives "COL".
                If xDOC.SelectSingleNode(strNodename).Attributes.Count > 0 Then
                    If xDOC.SelectSingleNode(strNodename).Attributes(0).Name.ToUpper = "CODE" Then
                        strValue = xDOC.SelectSingleNode(strNodename).Attributes(0).Value
                    Else
                        strValue = ""
                    End If
                Else
                    strValue = ""
                End If
            End If

            ' Entities are decoded one pass each in this order, so "&amp;gt;" ends as "&gt;", not
            ' ">". The upper-case forms are decoded the same way.
            strValue = Replace(strValue, "&gt;", ">")
            strValue = Replace(strValue, "&lt;", "<")
            strValue = Replace(strValue, "&amp;", "&")
            strValue = Replace(strValue, "&quot;", Chr(34))
            strValue = Replace(strValue, "&apos;", "'")
            strValue = Replace(strValue, "&GT;", ">")
            strValue = Replace(strValue, "&LT;", "<")
            strValue = Replace(strValue, "&AMP;", "&")
            strValue = Replace(strValue, "&QUOT;", Chr(34))
            strValue = Replace(strValue, "&APOS;", "'")

            Return strValue

        Catch ex As Exception

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Maps a vendor loss cause to a salvage loss type through the APS lookup. On any error it logs
    ''' and returns Nothing, because the result variable was never assigned.
    ''' </summary>
    Private Function fnConvertLossType(ByVal strVendorLossType As String) As String

        Dim strReturnSalvageLossType As String

        Dim objYARD As clsDBcalls

        Try

            objYARD = New clsDBcalls

            Dim strDBsystem As String = ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString
            Dim strSQL As String = "usp_EAI_Losstype_Lookup '" & funEscapeSql(strVendorLossType) & "'"

            strReturnSalvageLossType = objYARD.funReturnScalar(strDBsystem, strSQL)

        Catch ex As Exception

            Log.LogError("TE - fnConvertLossType: Error while accessing data " & ex.Message & " " & ex.Source & vbCrLf & _
                              ex.StackTrace)

        Finally

            If Not objYARD Is Nothing Then objYARD = Nothing

        End Try

        Return strReturnSalvageLossType

    End Function
    ''' <summary>
    ''' Used only for provider responses embedded in the SQL text: quotes become &amp;apos; instead
    ''' of being doubled.
    ''' </summary>
    Private Function funReplaceSingleQuot(ByVal source As String) As String
        Return Replace(source, "'", "&apos;")
    End Function 'funReplaceSingleQuot

    ''' <summary>
    ''' Doubles single quotes for values placed inside quoted SQL literals: "O'Brien" becomes
    ''' 'O''Brien'.
    ''' </summary>
    Private Function funEscapeSql(ByVal source As String) As String
        Return Replace(source, "'", "''")
    End Function 'funEscapeSql

End Class


End Namespace
