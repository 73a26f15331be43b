' Manages license keys and the phone IDs registered against them, stored in database tables whose
' names are held in Shared fields. Those names must be set before any query runs, either by one of
' the outer class's constructors or by the nested Autoprovisioning constructor. Because the fields
' are Shared, the most recent constructor call decides the tables for every instance. Keys are
' loaded into JugglerKey objects together with their phone rows and parameters. Loading also
' deletes duplicate phone rows and renames older phone IDs to the current one. CheckRegisterPhone
' only decides whether a phone may register, while RegPhone, UnregisterPhone and the other save
' methods write phone rows and status changes.
Imports System.Text
Imports HelpersObnorelPublic

Namespace AutoprovLibs.v1
    Public Class KeysLicense
        ''' <summary>
        ''' Shared, so it is overwritten by whichever constructor ran last; it is stored here and
        ''' not read anywhere in this class.
        ''' </summary>
        Friend Shared _testVersionDays As Integer
        ''' <summary>
        ''' Shared like the other settings; it is assigned by both outer constructors, and no method
        ''' in this class reads it.
        ''' </summary>
        Friend Shared _publicKey As String

        ''' <summary>
        ''' Name of the license row table. Every lookup and save of a key goes through it, so it
        ''' must be set before GetJugglerKey, SaveKeyJuggler or JugglerKeyExists are called.
        ''' </summary>
        Friend Shared _dbTableLicenseCodes As String
        ''' <summary>
        ''' Name of the table of phone rows per license key. It is read and written by the
        ''' registration, unregistration and duplicate-removal methods.
        ''' </summary>
        Friend Shared _dbTableLicenseCodesPhoneIds As String
        ''' <summary>
        ''' Name of the table holding the Params text of a key, looked up by LicenseCodeGUID when a
        ''' JugglerKey is loaded.
        ''' </summary>
        Friend Shared _dbTableLicenseCodesParams As String

        ''' <summary>
        ''' Customer and invoice table names are set only by the nine-argument constructor; with the
        ''' five-argument constructor they keep whatever value an earlier call left, or Nothing.
        ''' </summary>
        Friend Shared _dbTableCustomers As String
        Friend Shared _dbTableInvoices As String
        Friend Shared _dbTableInvoiceDetails As String
        Friend Shared _dbTableInvoiceUpdates As String

        ''' <summary>
        ''' Five-argument form: it sets only the license tables and leaves the customer and invoice
        ''' table fields untouched. Because the fields are Shared, this changes the tables used by
        ''' every existing instance as well.
        ''' </summary>
        Sub New(ByVal TestVersionDays As Integer,
                ByVal PublicKey As String,
                ByVal dbTable_LicenseCodes As String,
                ByVal dbTable_LicenseCodesPhoneIds As String,
                ByVal dbTable_LicenseCodesParams As String)

            _testVersionDays = TestVersionDays
            _publicKey = PublicKey

            _dbTableLicenseCodes = dbTable_LicenseCodes
            _dbTableLicenseCodesPhoneIds = dbTable_LicenseCodesPhoneIds
            _dbTableLicenseCodesParams = dbTable_LicenseCodesParams
        End Sub

        ''' <summary>
        ''' Full form: it sets the same license tables as the five-argument constructor plus the
        ''' customer and invoice tables, again overwriting the Shared values for all instances.
        ''' </summary>
        Sub New(ByVal TestVersionDays As Integer,
                ByVal PublicKey As String,
                ByVal dbTable_LicenseCodes As String,
                ByVal dbTable_LicenseCodesPhoneIds As String,
                ByVal dbTable_LicenseCodesParams As String,
                ByVal dbTable_Customers As String,
                ByVal dbTable_Invoices As String,
                ByVal dbTable_InvoiceDetails As String,
                ByVal dbTable_InvoiceUpdates As String)

            _testVersionDays = TestVersionDays
            _publicKey = PublicKey

            _dbTableLicenseCodes = dbTable_LicenseCodes
            _dbTableLicenseCodesPhoneIds = dbTable_LicenseCodesPhoneIds
            _dbTableLicenseCodesParams = dbTable_LicenseCodesParams

            _dbTableCustomers = dbTable_Customers
            _dbTableInvoices = dbTable_Invoices
            _dbTableInvoiceDetails = dbTable_InvoiceDetails
            _dbTableInvoiceUpdates = dbTable_InvoiceUpdates
        End Sub


#Region "Juggler"

#Region "Public interface"

        ''' <summary>
        ''' Makes a value usable inside a single-quoted SQL literal by doubling backslashes and then
        ''' single quotes; Nothing becomes "". Example: a'b\c becomes a''b\\c.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            Return If(value, "").Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>
        ''' Returns True when at least one license row carries this exact key; the key is escaped
        ''' through SqlText before it is put in the WHERE text.
        ''' </summary>
        Private Shared Function JugglerKeyExists(ByVal licenseKey As String) As Boolean
            Return SQL2.SELECT_COUNT_FROM_TABLE(_dbTableLicenseCodes, String.Format("LicenseKey='{0}'", SqlText(licenseKey))) > 0
        End Function

        ''' <summary>
        ''' Builds a 20-character key: a two-letter type prefix, a trial digit, the date as
        ''' two-digit year, one hex month digit and two-digit day, then 12 random characters.
        ''' Example: a Juggler trial key in month 11 on day 05 starts AA0, then the year, then B05.
        ''' </summary>
        Public Function GenerateLicenseKey(ByVal isJuggler As Boolean, ByVal keyDate As Date, ByVal isTrialKey As Boolean) As String
            Dim LicenseKey As New StringBuilder

            ' AA marks a Juggler key and BA marks any other key; these first two characters are
            ' the only place the type is encoded.
            LicenseKey.Append(IIf(isJuggler, "AA", "BA"))
            ' Note the inversion: a trial key gets 0 and a full key gets 1.
            LicenseKey.Append(IIf(isTrialKey, "0", "1"))
            LicenseKey.Append(Format(keyDate, "yy"))
            ' The month is written as a single hex digit so that it always takes one character: 1
            ' to 9 stay digits, 10 to 12 become A to C.
            LicenseKey.Append(CInt(Format(keyDate, "MM")).ToString("X").ToUpper)
            LicenseKey.Append(Format(keyDate, "dd"))
            ' The random tail is what makes keys generated on the same day differ; nothing here
            ' checks the result against existing keys.
            LicenseKey.Append(Common.GetRandomString(12, HelpersObnorelPublic.Enums.RamdomType.NumericLetters))

            Return LicenseKey.ToString
        End Function

        ''' <summary>
        ''' Writes a phone row keyed by the caller's GUID, storing the phone ID together with its
        ''' hex MD5 hash, the status as an integer and the creation date.
        ''' </summary>
        Public Function SaveKeyJugglerPhoneIds(ByVal theGUID As String,
                                               ByVal licenseKey As String,
                                               ByVal PhoneId As String,
                                               ByVal PhoneStatus As Integer,
                                               ByVal CreatedDate As DateTime) As Boolean

            Dim listFld As New List(Of SQL2.FieldValue)

            listFld.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            listFld.Add(New SQL2.FieldValue("PhoneId", PhoneId))
            ' The MD5 column is always derived from PhoneId here, so the two columns stay
            ' consistent whenever this method writes a row.
            listFld.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(PhoneId, Crypt.MD5.MD5Format.Hex)))
            listFld.Add(New SQL2.FieldValue("PhoneStatus", PhoneStatus))
            listFld.Add(New SQL2.FieldValue("CreatedDate", CreatedDate))

            Return SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, listFld, "GUID", theGUID, False)
        End Function

        Public Function UnregisterTestPhones(ByVal licenseKey As String) As Boolean
            ' Logs the call against the key before the bulk status change.
            HelpersAutoprov.TraceLog.TraceLogCaller_LicenseKey(licenseKey, "")
            ' This moves every phone row of the key from Registered to Unregistered. Rows with any
            ' other status are left as they are.
            Dim sqlUpdate As String = String.Format("UPDATE {0} SET PhoneStatus={1} WHERE LicenseKey='{2}' AND PhoneStatus={3}",
                                                    _dbTableLicenseCodesPhoneIds,
                                                    CInt(HelpersAutoprov.Enums.PhoneStatus.Unregistered),
                                                    SqlText(licenseKey),
                                                    CInt(HelpersAutoprov.Enums.PhoneStatus.Registered))
            ' Returns the success flag from ExecuteCommand. Phones already Unregistered or Banned
            ' are not counted or changed.
            Return SQL2.ExecuteCommand(sqlUpdate)
        End Function

#End Region

#Region "Classes , *****************************************************************************************************************"

        ''' <summary>
        ''' Plain holder for one customer's number, first name, last name and company, filled only
        ''' through its constructor.
        ''' </summary>
        Public Class ResellerCustomer
            Public CustomerNumber As String
            Public Firstname As String
            Public Lastname As String
            Public Company As String

            Sub New(ByVal _customerNumber As String,
                    ByVal _firstname As String,
                    ByVal _lastname As String,
                    ByVal _company As String)

                Me.CustomerNumber = _customerNumber
                Me.Firstname = _firstname
                Me.Lastname = _lastname
                Me.Company = _company
            End Sub
        End Class


        ''' <summary>
        ''' Groups the key and phone operations. Its constructor replaces the three Shared license
        ''' table names, so creating one changes the tables that the outer class and every other
        ''' instance use as well.
        ''' </summary>
        Public Class Autoprovisioning
            Sub New()
                _dbTableLicenseCodes = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
                _dbTableLicenseCodesPhoneIds = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
                _dbTableLicenseCodesParams = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
            End Sub

            ''' <summary>
            ''' Returns the LicenseKey of the newest phone row that belongs to the given customer
            ''' and whose PhoneId is one of the three IDs passed in. It returns "" at once when the
            ''' customer number or licId is empty.
            ''' </summary>
            Public Function GetActivationKeyString(ByVal customerNumber As String,
                                                   ByVal licId As String,
                                                   ByVal licId_Left As String,
                                                   ByVal previousLicId As String) As String

                If customerNumber = "" Or licId = "" Then Return ""
                Dim tablesFrom As String = ""
                Dim fldRet As String = ""
                Dim sqlWhere As New StringBuilder

                ' Implicit join of license rows (lic) and phone rows (licp), linked by LicenseKey
                ' in the WHERE text below.
                tablesFrom = String.Format("{0} as lic, {1} licp", _dbTableLicenseCodes, _dbTableLicenseCodesPhoneIds)
                fldRet = "licp.LicenseKey"
                sqlWhere.Append("lic.LicenseKey=licp.LicenseKey")
                sqlWhere.Append(" AND LENGTH(lic.LicenseKey)>0")
                ' Excluding empty PhoneIds means an empty licId_Left or previousLicId in the IN
                ' list below can never match a row.
                sqlWhere.Append(" AND LENGTH(licp.PhoneId)>0")
                sqlWhere.AppendFormat(" AND lic.CustomerNumber='{0}'", SqlText(customerNumber))
                sqlWhere.AppendFormat(" AND licp.PhoneId IN ('{0}','{1}','{2}')", SqlText(licId), SqlText(licId_Left), SqlText(previousLicId))
                ' The ORDER BY is carried inside the WHERE text, so it must stay the last clause
                ' appended; newest RoboTimeStamp comes first.
                sqlWhere.Append(" ORDER BY licp.RoboTimeStamp DESC")
                Return SQL2.SELECT_SCALAR_FROM_TABLE(tablesFrom, fldRet, sqlWhere.ToString, GetType(String))
            End Function

            ''' <summary>
            ''' In-memory view of one license row, with its phone rows and parsed parameters. An
            ''' instance made with the parameterless constructor stands for a key that was not
            ''' found.
            ''' </summary>
            Public Class JugglerKey

                ''' <summary>
                ''' One phone row of a key. PhoneStatus holds the database integer cast to the
                ''' PhoneStatus enum.
                ''' </summary>
                Public Class JugglerKeyPhoneID
#Region "Public fields/properties"
                    Public Property GUID As String
                    Public Property LicenseKey As String
                    Public Property PhoneID As String
                    Public Property PhoneStatus As HelpersAutoprov.Enums.PhoneStatus
                    Public Property CreatedDate As Date
#End Region
                End Class

#Region "Public fields/properties"
                Public Property GUID As String
                Public Property CustomerGUID As String
                Public Property ShopCustomerGUID As String
                Public Property ShopInvoiceGUID As String
                Public Property ShopArticleGUID As String
                Public Property SchemeGUID As String
                Public Property BrandID As Integer
                Public Property InvoiceNumber As String
                Public Property CustomerNumber As String
                Public Property Firstname As String
                Public Property Lastname As String
                Public Property Company As String
                Public Property ArticleGUID As String
                Public Property LicenseKey As String
                ''' <summary>
                ''' The counter exactly as stored in the database, before Factor is applied.
                ''' </summary>
                Public Property LicenseCounterOrig As Integer
                ''' <summary>
                ''' Effective number of phones allowed, which CheckRegisterPhone compares with the
                ''' count of Registered phones; see the constructor for how it is derived.
                ''' </summary>
                Public Property LicenseCounter As Integer
                Public Property Factor As Double
                Public Property IsActive As Boolean
                Public Property IsTestKey As Boolean
                Public Property LicenseDate As Date
                Public Property ValidUntil As Date
                Public Property CreatedDate As Date
                ''' <summary>
                ''' The initializers are replaced in both constructors: by a fresh list in the
                ''' parameterless one and by the parsed parameter list in the data constructor.
                ''' </summary>
                Public Property PhoneIDs As New List(Of JugglerKeyPhoneID)
                Public Property Params As New List(Of AutoprovLibs.v2.libParams.AprParam)
#End Region

#Region "Constructors"

                ''' <summary>
                ''' Reads a column only when the row's table has it, otherwise it starts from
                ''' Nothing. Booleans go through CBool and integers through CType only when numeric.
                ''' Non-numeric integer input is logged and passed on unchanged. Double and Date
                ''' values are not converted here. Every result then goes through
                ''' Common.NotNullValue with the requested type.
                ''' </summary>
                Private Function GetDataFieldValue(ByVal DR As DataRow,
                                                   ByVal fieldName As String,
                                                   ByVal objType As Type) As Object
                    Dim retObj As Object = Nothing
                    If DR.Table.Columns.Contains(fieldName) Then
                        retObj = DR.Item(fieldName)
                        If objType Is GetType(Boolean) Then
                            retObj = CBool(retObj)
                        ElseIf objType Is GetType(Integer) Then
                            ' A non-numeric value such as text in BrandID is not converted here;
                            ' it is only logged, and NotNullValue receives the raw object.
                            If IsNumeric(retObj) Then
                                retObj = CType(retObj, Integer)
                            Else
                                HelpersAutoprov.Log.WriteLog("GetDataFieldValue", String.Format("RetObj [""{0}""] is not numeric: ""{1}""", fieldName, retObj))
                            End If
                        End If
                    End If
                    Return Common.NotNullValue(retObj, objType)
                End Function

                ''' <summary>
                ''' Builds the key from a license row, its phone-row table and the raw Params text.
                ''' Missing license columns are tolerated through GetDataFieldValue, but each phone
                ''' row must have the GUID, LicenseKey, PhoneId, PhoneStatus and CreatedDate
                ''' columns, because they are read directly.
                ''' </summary>
                Public Sub New(ByVal _drLicenseCode As DataRow,
                               ByVal _dtPhoneIds As DataTable,
                               ByVal _params As String)

                    MyBase.New()

                    Me.GUID = GetDataFieldValue(_drLicenseCode, "GUID", GetType(String))
                    Me.CustomerGUID = GetDataFieldValue(_drLicenseCode, "CustomerGUID", GetType(String))
                    Me.ShopCustomerGUID = GetDataFieldValue(_drLicenseCode, "ShopCustomerGUID", GetType(String))
                    Me.ShopInvoiceGUID = GetDataFieldValue(_drLicenseCode, "ShopInvoiceGUID", GetType(String))
                    Me.ShopArticleGUID = GetDataFieldValue(_drLicenseCode, "ShopArticleGUID", GetType(String))
                    Me.SchemeGUID = GetDataFieldValue(_drLicenseCode, "SchemeGUID", GetType(String))
                    Me.BrandID = GetDataFieldValue(_drLicenseCode, "BrandID", GetType(Integer))
                    Me.InvoiceNumber = GetDataFieldValue(_drLicenseCode, "InvoiceNumber", GetType(String))
                    Me.CustomerNumber = GetDataFieldValue(_drLicenseCode, "CustomerNumber", GetType(String))
                    Me.Firstname = GetDataFieldValue(_drLicenseCode, "Firstname", GetType(String))
                    Me.Lastname = GetDataFieldValue(_drLicenseCode, "Lastname", GetType(String))
                    Me.Company = GetDataFieldValue(_drLicenseCode, "Company", GetType(String))
                    Me.ArticleGUID = GetDataFieldValue(_drLicenseCode, "ArticleGUID", GetType(String))
                    Me.LicenseKey = GetDataFieldValue(_drLicenseCode, "LicenseKey", GetType(String))
                    Me.LicenseCounterOrig = GetDataFieldValue(_drLicenseCode, "LicenseCounter", GetType(Integer))
                    Me.Factor = GetDataFieldValue(_drLicenseCode, "Factor", GetType(Double))
                    Me.IsActive = GetDataFieldValue(_drLicenseCode, "IsActive", GetType(Boolean))
                    Me.LicenseDate = GetDataFieldValue(_drLicenseCode, "LicenseDate", GetType(Date))
                    Me.ValidUntil = GetDataFieldValue(_drLicenseCode, "ValidUntil", GetType(Date))
                    Me.CreatedDate = GetDataFieldValue(_drLicenseCode, "CreatedDate", GetType(Date))
                    ' Any key with a real expiry date (year after 1899) is treated as a test key,
                    ' even if the stored IsTestKey flag is false.
                    Me.IsTestKey = GetDataFieldValue(_drLicenseCode, "IsTestKey", GetType(Boolean)) Or Me.ValidUntil.Year > 1899

                    ' Factor scales the counter only for keys without an expiry date, rounding up.
                    ' Example: an original counter of 10 with Factor 1.25 gives 12.5, which
                    ' becomes 13. A key with an expiry date keeps 10. ValidUntil must be assigned
                    ' before this line.
                    Me.LicenseCounter = IIf(Me.ValidUntil.Year = 1899, Math.Ceiling(Me.LicenseCounterOrig * Me.Factor), Me.LicenseCounterOrig)

                    Dim phoneID As JugglerKeyPhoneID
                    ' The phone rows are copied in table order; duplicates are kept here and
                    ' removed later by RemoveDuplicatedPhoneIDs.
                    For Each dr As DataRow In _dtPhoneIds.Rows
                        phoneID = New JugglerKeyPhoneID
                        phoneID.GUID = dr.Item("GUID")
                        phoneID.LicenseKey = dr.Item("LicenseKey")
                        phoneID.PhoneID = dr.Item("PhoneId")
                        phoneID.PhoneStatus = dr.Item("PhoneStatus")
                        phoneID.CreatedDate = dr.Item("CreatedDate")
                        Me.PhoneIDs.Add(phoneID)
                    Next
                    ' The Params text is parsed by v2.libParams, and its AprParams list replaces
                    ' the default empty list.
                    Dim libParams As New AutoprovLibs.v2.libParams(_params)
                    Me.Params = libParams.AprParams
                End Sub

                ''' <summary>
                ''' Defaults for a key that was not found. IsActive is False, so both
                ''' CheckRegisterPhone and UnregisterPhone answer License_is_not_active. The
                ''' year-1899 dates mean no date, so the expiry check is skipped. CustomerGUID and
                ''' the other shop GUIDs stay Nothing.
                ''' </summary>
                Public Sub New()
                    Me.GUID = ""
                    Me.SchemeGUID = ""
                    Me.BrandID = 0
                    Me.InvoiceNumber = ""
                    Me.CustomerNumber = ""
                    Me.Firstname = ""
                    Me.Lastname = ""
                    Me.Company = ""
                    Me.ArticleGUID = ""
                    Me.LicenseKey = ""
                    Me.LicenseCounter = 0
                    Me.IsActive = False
                    Me.IsTestKey = False
                    Me.LicenseDate = New Date(1899, 12, 31)
                    Me.ValidUntil = New Date(1899, 12, 31)
                    Me.CreatedDate = New Date(1899, 12, 31)

                    Me.PhoneIDs = New List(Of JugglerKeyPhoneID)
                    Me.Params = New List(Of AutoprovLibs.v2.libParams.AprParam)
                End Sub
#End Region

            End Class

            ''' <summary>
            ''' Loads a key by LicenseKey and removes duplicate phone rows. It then renames in the
            ''' database and in memory any phone row carrying licId_Left or previousLicId to licId.
            ''' The method always returns an object; it is an empty default key when no row matches.
            ''' </summary>
            Public Function GetJugglerKey(ByVal licenseKey As String,
                                          ByVal licId As String,
                                          ByVal licId_Left As String,
                                          ByVal previousLicId As String) As JugglerKey

                Dim ret As New JugglerKey
                ' LENGTH(LicenseKey)>0 keeps an empty key from matching license rows whose key
                ' column is empty.
                Dim drKey As DataRow = SQL2.SELECT_ROW_FROM_TABLE(_dbTableLicenseCodes, String.Format("LicenseKey='{0}' AND LENGTH(LicenseKey)>0", SqlText(licenseKey)), True)
                If Not drKey Is Nothing Then
                    ' The phone rows and the params are fetched with values taken from the loaded
                    ' row, so both stay tied to the row that was actually found.
                    Dim dtPhoneIds As DataTable = SQL2.SELECT_FROM_TABLE(_dbTableLicenseCodesPhoneIds, String.Format("LicenseKey='{0}' AND LENGTH(LicenseKey)>0", drKey.Item("LicenseKey")), "")
                    Dim strParams As String = SQL2.SELECT_SCALAR_FROM_TABLE(_dbTableLicenseCodesParams, "Params", String.Format("LicenseCodeGUID='{0}'", drKey.Item("GUID")), GetType(String))
                    ret = New JugglerKey(drKey, dtPhoneIds, strParams)
                End If
                ' This runs even for an empty default key, where the phone list is empty and
                ' nothing is deleted or logged.
                RemoveDuplicatedPhoneIDs(ret)

                ' licId_Left > "" is True only for a non-empty string; Nothing compares as "" in
                ' Visual Basic, so it skips this block as well.
                If licId_Left > "" Then
                    'This licid might have registered before with another brand or with Auto Install Mac DMG set-up file.
                    'In that case keep the one and deregister the other ones
                    Dim myPhoneID As JugglerKey.JugglerKeyPhoneID

                    Dim listOneIds As List(Of JugglerKey.JugglerKeyPhoneID)

                    ' Duplicate removal ran before this rename. If licId already had its own row,
                    ' the list can now hold two entries with PhoneID licId, and later Find calls
                    ' return the first one.
                    If ret.PhoneIDs.Find(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = licId_Left) IsNot Nothing Then
                        'licId_Left is found in database. Change it with licid
                        HelpersAutoprov.Queries.Licensing.UpdatePhoneID(licenseKey, licId_Left, licId)
                        'licid left can be also found in db but also as licid
                        listOneIds = ret.PhoneIDs.FindAll(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = licId_Left)
                        ' The database update has already been issued above, so the in-memory
                        ' entries are renamed to match it without another query.
                        For Each myPhoneID In listOneIds
                            myPhoneID.PhoneID = licId
                        Next
                    End If
                End If
                ' Unlike licId_Left, previousLicId has no emptiness check, so an empty
                ' previousLicId matches any phone row whose PhoneID is empty.
                If ret.PhoneIDs.Find(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = previousLicId) IsNot Nothing Then
                    'previousLicId is found in database. Change it with licid
                    HelpersAutoprov.Queries.Licensing.UpdatePhoneID(licenseKey, previousLicId, licId)
                    Dim listOneIds As List(Of JugglerKey.JugglerKeyPhoneID) = ret.PhoneIDs.FindAll(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = previousLicId)
                    For Each myPhoneID In listOneIds
                        myPhoneID.PhoneID = licId
                    Next
                End If
                Return ret
            End Function

            ''' <summary>
            ''' Looks a key up by LicenseKey and scheme and removes duplicate phone rows. It does
            ''' not do the licId renaming of the other overload, and it has no LENGTH check on the
            ''' key.
            ''' </summary>
            Public Function GetJugglerKey(ByVal licenseKey As String,
                                          ByVal schemeGUID As String,
                                          ByVal parentTagStr As String) As JugglerKey
                Dim ret As New JugglerKey
                Dim sqlWhere As New StringBuilder
                sqlWhere.AppendFormat("LicenseKey='{0}'", SqlText(licenseKey))
                ' With no parent tag, only the exact scheme matches. With a parent tag, a row
                ' under either the scheme or the parent tag is accepted.
                If parentTagStr = "" Then
                    sqlWhere.AppendFormat(" AND SchemeGUID='{0}'", SqlText(schemeGUID))
                Else
                    sqlWhere.AppendFormat(" AND SchemeGUID IN ('{0}','{1}')", SqlText(schemeGUID), SqlText(parentTagStr))
                End If
                Dim drKey As DataRow = SQL2.SELECT_ROW_FROM_TABLE(_dbTableLicenseCodes, sqlWhere.ToString, True)
                If Not drKey Is Nothing Then
                    Dim dtPhoneIds As DataTable = SQL2.SELECT_FROM_TABLE(_dbTableLicenseCodesPhoneIds, String.Format("LicenseKey='{0}'", drKey.Item("LicenseKey")), "")
                    Dim strParams As String = SQL2.SELECT_SCALAR_FROM_TABLE(_dbTableLicenseCodesParams, "Params", String.Format("LicenseCodeGUID='{0}'", drKey.Item("GUID")), GetType(String))
                    ret = New JugglerKey(drKey, dtPhoneIds, strParams)
                End If
                ' As in the other overload, the phone list is cleaned before the key is returned.
                RemoveDuplicatedPhoneIDs(ret)
                Return ret
            End Function

            ''' <summary>
            ''' Keeps one phone entry per PhoneID, namely the newest by CreatedDate. Rows for the
            ''' other entries are deleted from the database, the sync helper is notified, and the
            ''' details are logged. Example: entries A(p1, older), B(p1, newer) and C(p2) keep B and
            ''' C, and A is deleted.
            ''' </summary>
            Private Sub RemoveDuplicatedPhoneIDs(ByRef theJugglerKey As JugglerKey)
                'REMOVE Duplicates, ******************************************************************************************************
                Dim phoneids As List(Of JugglerKey.JugglerKeyPhoneID) = theJugglerKey.PhoneIDs.OrderByDescending(Function(x As JugglerKey.JugglerKeyPhoneID) x.CreatedDate).ToList
                Dim realPhoneIDs As New List(Of JugglerKey.JugglerKeyPhoneID)
                Dim dupPhoneIDs As New List(Of JugglerKey.JugglerKeyPhoneID)
                For Each phoneid In phoneids
                    If realPhoneIDs.Find(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = phoneid.PhoneID) Is Nothing Then
                        'The first occured item is the one that has the max createddate
                        realPhoneIDs.Add(phoneid)
                    Else
                        'other items are duplicates.
                        dupPhoneIDs.Add(phoneid)
                    End If
                Next

                'RemoveDuplicatedPhoneIDs *********************************************************************************************
                If dupPhoneIDs.Count > 0 Then
                    ' The duplicates are deleted by their row GUIDs, each quoted and comma-joined
                    ' by Common.ArrayToString into the IN list.
                    Dim gids As New ArrayList(dupPhoneIDs.Select(Function(x As JugglerKey.JugglerKeyPhoneID) x.GUID).ToArray)
                    Dim strGids As String = Common.ArrayToString(gids, ",", "'", "'")
                    Dim sqlQuery As String = String.Format("DELETE FROM {0} WHERE GUID IN ({1})",
                                                           _dbTableLicenseCodesPhoneIds,
                                                           strGids)
                    ' The sync helper is told about the deleted rows only when the DELETE command
                    ' reports success.
                    If SQL2.ExecuteCommand(sqlQuery) Then
                        HelpersAutoprov.Queries.Sync.SetLicensePhoneIdDeleteS(theJugglerKey.LicenseKey, dupPhoneIDs)
                    End If

                    'WRITE *****************************************************************************************************************
                    Dim sb As New Text.StringBuilder
                    sb.AppendLine("")
                    sb.AppendLine("RemoveDuplicatedPhoneIDs")
                    ' Reading HttpContext.Current.Request needs an active HTTP request, so this
                    ' path must only run inside one whenever duplicates exist.
                    sb.AppendLine(vbTab & System.Web.HttpContext.Current.Request.Url.ToString)
                    sb.AppendLine(vbTab & "Query:" & vbTab & sqlQuery)
                    sb.AppendLine(vbTab & "Key:" & vbTab & theJugglerKey.LicenseKey)
                    ' At this point PhoneIDs still holds the full list before de-duplication, so
                    ' the log shows every entry, including the deleted ones.
                    For Each ji As JugglerKey.JugglerKeyPhoneID In theJugglerKey.PhoneIDs
                        sb.AppendLine(vbTab & "GUID:" & vbTab & ji.GUID & vbTab & vbTab & "PhoneID:" & vbTab & ji.PhoneID)
                    Next
                    HelpersAutoprov.Log.LicenseCheck(sb.ToString)
                    HelpersAutoprov.TraceLog.TraceLogCaller_LicenseKey(theJugglerKey.LicenseKey, "")
                End If
                ' The in-memory list is replaced by the kept entries whether or not the DELETE
                ' succeeded.
                theJugglerKey.PhoneIDs = realPhoneIDs
            End Sub

            ''' <summary>
            ''' Writes the phone row with the caller's GUID as Registered, storing the phone ID and
            ''' its hex MD5. It does not set CreatedDate or LastVersionUpdate and does not change
            ''' any JugglerKey in memory.
            ''' </summary>
            Public Function RegPhone(ByVal phoneIdGUID As String,
                                     ByVal licenseKey As String,
                                     ByVal licid As String) As Boolean

                Dim listFlds As New List(Of SQL2.FieldValue)

                listFlds.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                listFlds.Add(New SQL2.FieldValue("PhoneId", licid))
                listFlds.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(licid, Crypt.MD5.MD5Format.Hex)))
                listFlds.Add(New SQL2.FieldValue("PhoneStatus", CInt(HelpersAutoprov.Enums.PhoneStatus.Registered)))
                Return SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, listFlds, "GUID", phoneIdGUID, False)
            End Function

            ''' <summary>
            ''' Counterpart of the three-argument RegPhone: it writes the same columns for the given
            ''' row GUID, with the status set to Unregistered.
            ''' </summary>
            Public Function UnregPhone(ByVal phoneIdGUID As String,
                                       ByVal licenseKey As String,
                                       ByVal licid As String) As Boolean

                Dim listFlds As New List(Of SQL2.FieldValue)

                listFlds.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                listFlds.Add(New SQL2.FieldValue("PhoneId", licid))
                listFlds.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(licid, Crypt.MD5.MD5Format.Hex)))
                listFlds.Add(New SQL2.FieldValue("PhoneStatus", CInt(HelpersAutoprov.Enums.PhoneStatus.Unregistered)))
                Return SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, listFlds, "GUID", phoneIdGUID, False)
            End Function

            ''' <summary>
            ''' Registers licid on an already loaded key and keeps the key's in-memory list in step
            ''' with the database. An existing entry with a GUID is updated; otherwise a new row is
            ''' inserted under a fresh 32-character GUID.
            ''' </summary>
            Public Function RegPhone(ByRef activationKey As JugglerKey, ByVal licid As String) As Boolean
                Dim thePhoneID As JugglerKey.JugglerKeyPhoneID

                thePhoneID = activationKey.PhoneIDs.Find(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = licid)
                Dim ret As Boolean = False
                Dim _dtSqlFields As New List(Of SQL2.FieldValue)

                ' These two fields are shared by both branches below; the insert branch appends
                ' the identifying columns to the same list.
                _dtSqlFields.Add(New SQL2.FieldValue("PhoneStatus", CInt(HelpersAutoprov.Enums.PhoneStatus.Registered)))
                _dtSqlFields.Add(New SQL2.FieldValue("LastVersionUpdate", Now))
                ' An entry with an empty GUID cannot be addressed by row key, so it is treated
                ' like a missing entry and a new row is written.
                If thePhoneID Is Nothing OrElse thePhoneID.GUID = "" Then
                    Dim guid As String = Common.NewGUID(32)
                    _dtSqlFields.Add(New SQL2.FieldValue("GUID", guid))
                    _dtSqlFields.Add(New SQL2.FieldValue("LicenseKey", activationKey.LicenseKey))
                    _dtSqlFields.Add(New SQL2.FieldValue("PhoneId", licid))
                    _dtSqlFields.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(licid, Crypt.MD5.MD5Format.Hex)))
                    _dtSqlFields.Add(New SQL2.FieldValue("CreatedDate", Now))

                    ret = SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, _dtSqlFields, "GUID", guid, True)
                    ' The new entry is added to the list only after a successful save, so a failed
                    ' insert leaves the in-memory key unchanged. Its CreatedDate comes from a
                    ' second Now call, so it can differ slightly from the stored one.
                    If ret Then activationKey.PhoneIDs.Add(New JugglerKey.JugglerKeyPhoneID With {.GUID = guid, .LicenseKey = activationKey.LicenseKey, .PhoneID = licid, .PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered, .CreatedDate = Now})
                Else
                    ' Updates only PhoneStatus and LastVersionUpdate on the existing row, leaving
                    ' its PhoneId, MD5 and CreatedDate as they were.
                    ret = SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, _dtSqlFields, "GUID", thePhoneID.GUID, False)
                    If ret And Not thePhoneID Is Nothing Then
                        thePhoneID.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered
                    End If
                End If
                Return ret
            End Function

            ''' <summary>
            ''' Compares two customer numbers after removing one leading "7107-" from each. Only the
            ''' incoming number is trimmed. Example: " 7107-123" and "123" match, but "123 " stored
            ''' on the license does not match "123".
            ''' </summary>
            Public Function CustomerNumberMatches(ByVal inCustomerNumber As String,
                                                  ByVal licenseCustomerNumber As String) As Boolean

                inCustomerNumber = Trim(inCustomerNumber)
                ' Replace with start 1 and count 1 removes only the first occurrence; StartsWith
                ' ensures that this occurrence is the prefix.
                If inCustomerNumber > "" AndAlso inCustomerNumber.StartsWith("7107-") Then
                    inCustomerNumber = Replace(inCustomerNumber, "7107-", "", 1, 1)
                End If
                If licenseCustomerNumber > "" AndAlso licenseCustomerNumber.StartsWith("7107-") Then
                    licenseCustomerNumber = Replace(licenseCustomerNumber, "7107-", "", 1, 1)
                End If
                Return inCustomerNumber = licenseCustomerNumber
            End Function

            ''' <summary>
            ''' Decides, without registering, whether licId may register on the key. The checks run
            ''' in order: active, not expired, customer match, then phone status and license count.
            ''' Apart from the deletions and renames inside GetJugglerKey it writes nothing, so a
            ''' caller must still use RegPhone to record the phone.
            ''' </summary>
            Public Function CheckRegisterPhone(ByVal customerNumber As String,
                                               ByVal licenseKey As String,
                                               ByVal licId As String,
                                               ByVal licId_Left As String,
                                               ByVal previousLicID As String,
                                               ByVal dontCheckLicenseCount As Boolean) As HelpersAutoprov.Enums.ResponseStatus
                Dim retStatus As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet
                Dim jk As JugglerKey

                ' A key that is not found comes back with IsActive False and so stops at the first
                ' check.
                jk = GetJugglerKey(licenseKey, licId, licId_Left, previousLicID)
                'Juggler check
                If jk.IsActive = False Then
                    'Key is innactive
                    retStatus = HelpersAutoprov.Enums.ResponseStatus.License_is_not_active
                ElseIf jk.ValidUntil.Year > 1899 AndAlso jk.ValidUntil < Now Then
                    'Key has expired
                    retStatus = HelpersAutoprov.Enums.ResponseStatus.License_is_expired
                ElseIf Not CustomerNumberMatches(customerNumber, jk.CustomerNumber) Then
                    'Customer number does not match
                    retStatus = HelpersAutoprov.Enums.ResponseStatus.Customer_does_not_match
                Else
                    ' Only Registered entries use up a license; Unregistered and Banned entries do
                    ' not count.
                    Dim currentLicenseCount As Integer = jk.PhoneIDs.FindAll(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered).Count
                    Dim thePhoneID As JugglerKey.JugglerKeyPhoneID = jk.PhoneIDs.Find(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = licId)

                    ' This flag skips every phone and count check and reports a reregistration,
                    ' even for a phone that is banned or new.
                    If dontCheckLicenseCount Then
                        'Hmm, in this case, you don't care if the key exist and this is now his first time.
                        retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_reregisteration_succeeded
                    Else
                        ' Example: with LicenseCounter 13 and 13 Registered phones, a new phone
                        ' gets Max_number_of_licenses_reached, while with 12 it gets
                        ' Phone_new_registeration_succeeded.
                        If thePhoneID Is Nothing Then
                            'New licID
                            If currentLicenseCount < jk.LicenseCounter Then
                                'Phone OK
                                retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_new_registeration_succeeded
                            Else
                                'Max licenseKey reached
                                retStatus = HelpersAutoprov.Enums.ResponseStatus.Max_number_of_licenses_reached
                            End If
                        Else
                            ' A status that is none of Registered, Banned or Unregistered leaves
                            ' the result at NotSet.
                            If thePhoneID.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered Then
                                retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_already_registered
                            ElseIf thePhoneID.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Banned Then
                                'Phone is banned
                                retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_banned
                            ElseIf thePhoneID.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered Then
                                'Phone was unregistered. Licenses left
                                If currentLicenseCount < jk.LicenseCounter Then
                                    'Current licenses are fewer than available licenses
                                    retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_reregisteration_succeeded
                                Else
                                    'All licenses are in use
                                    retStatus = HelpersAutoprov.Enums.ResponseStatus.Max_number_of_licenses_reached
                                End If
                            End If

                        End If
                    End If
                End If

                Return retStatus
            End Function

            ''' <summary>
            ''' Thin wrapper around the eight-argument SaveKeyJuggler with the same arguments.
            ''' </summary>
            Public Function SetJugglerKey(ByVal customerNumber As String,
                                          ByVal articleGUID As String,
                                          ByVal licenseKey As String,
                                          ByVal licenseCounter As Integer,
                                          ByVal isActive As Boolean,
                                          ByVal licenseDate As Date,
                                          ByVal validUntil As Date,
                                          ByVal isTestKey As Boolean) As Boolean

                Return SaveKeyJuggler(customerNumber,
                                      articleGUID,
                                      licenseKey,
                                      licenseCounter,
                                      isActive,
                                      licenseDate,
                                      validUntil,
                                      isTestKey)
            End Function

            ''' <summary>
            ''' Saves a license row with a newly generated GUID as its key, so every call targets a
            ''' new row key.
            ''' </summary>
            Public Function SaveKeyJuggler(ByVal customerNumber As String,
                                           ByVal articleGUID As String,
                                           ByVal licenseKey As String,
                                           ByVal licenseCounter As Integer,
                                           ByVal isActive As Boolean,
                                           ByVal licenseDate As Date,
                                           ByVal validUntil As Date,
                                           ByVal isTestKey As Boolean) As Boolean

                Dim _dtSqlFields As New List(Of SQL2.FieldValue)
                Dim guid As String = Common.NewGUID(32)
                ' An unset date (Nothing, which is Date.MinValue) is stored as the year-1899 value
                ' that the loading code reads as no expiry.
                If validUntil = Nothing Then validUntil = New Date(1899, 12, 31)

                ' Factor is fixed at 1 here, so the effective counter of keys saved this way
                ' equals LicenseCounter.
                Dim _factor As Double = 1

                _dtSqlFields.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
                _dtSqlFields.Add(New SQL2.FieldValue("ArticleGUID", articleGUID))
                _dtSqlFields.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                _dtSqlFields.Add(New SQL2.FieldValue("LicenseCounter", licenseCounter))
                _dtSqlFields.Add(New SQL2.FieldValue("Factor", _factor))
                ' Booleans are stored as 1 or 0.
                _dtSqlFields.Add(New SQL2.FieldValue("IsActive", IIf(isActive, 1, 0)))
                _dtSqlFields.Add(New SQL2.FieldValue("IsTestKey", IIf(isTestKey, 1, 0)))
                _dtSqlFields.Add(New SQL2.FieldValue("LicenseDate", licenseDate))
                _dtSqlFields.Add(New SQL2.FieldValue("ValidUntil", validUntil))
                Return SQL2.SaveRow(_dbTableLicenseCodes, _dtSqlFields, "GUID", guid, False)
            End Function

            ''' <summary>
            ''' Returns the LicenseKey of the oldest license row matching the shop customer, invoice
            ''' and article GUIDs and the customer and invoice numbers. All five conditions must
            ''' match; customerGUID plays no part in the query.
            ''' </summary>
            Public Function GetExistingLicenseKey(ByVal customerGUID As String,
                                                  ByVal shopCustomerGUID As String,
                                                  ByVal shopInvoiceGUID As String,
                                                  ByVal shopArticleGUID As String,
                                                  ByVal customerNumber As String,
                                                  ByVal invoiceNumber As String) As String
                Dim sb As New Text.StringBuilder
                sb.AppendFormat("SELECT LicenseKey FROM {0}", _dbTableLicenseCodes)
                sb.AppendFormat(" WHERE ShopCustomerGUID='{0}'", SqlText(shopCustomerGUID))
                sb.AppendFormat(" AND ShopInvoiceGUID='{0}'", SqlText(shopInvoiceGUID))
                sb.AppendFormat(" AND ShopArticleGUID='{0}'", SqlText(shopArticleGUID))
                sb.AppendFormat(" AND CustomerNumber='{0}'", SqlText(customerNumber))
                sb.AppendFormat(" AND InvoiceNumber='{0}'", SqlText(invoiceNumber))
                sb.Append(" ORDER BY CreatedDate ASC")
                Return SQL2.SELECT_SCALAR_FROM_TABLE(sb.ToString, GetType(String))
            End Function

            ''' <summary>
            ''' Full form of the license row save: a new 32-character GUID, RequestedOn set to the
            ''' current time, the shop customer details, and the same year-1899 default for an unset
            ''' validUntil.
            ''' </summary>
            Public Function SaveKeyJuggler(ByVal customerGUID As String,
                                           ByVal shopCustomerGUID As String,
                                           ByVal shopInvoiceGUID As String,
                                           ByVal shopArticleGUID As String,
                                           ByVal customerNumber As String,
                                           ByVal invoiceNumber As String,
                                           ByVal schemeGUID As String,
                                           ByVal brandID As Integer,
                                           ByVal licenseKey As String,
                                           ByVal licenseCounter As Integer,
                                           ByVal factor As Double,
                                           ByVal isActive As Boolean,
                                           ByVal licenseDate As Date,
                                           ByVal validUntil As Date,
                                           ByVal isTrialKey As Boolean,
                                           ByVal shopFirstname As String,
                                           ByVal shopLastname As String,
                                           ByVal shopCompany As String,
                                           ByVal shopCustomerNumber2 As String) As Boolean
                Dim _dtSqlFields As New List(Of SQL2.FieldValue)
                Dim guid As String = Common.NewGUID(32)
                If validUntil = Nothing Then validUntil = New Date(1899, 12, 31)

                _dtSqlFields.Add(New SQL2.FieldValue("CustomerGUID", customerGUID))
                _dtSqlFields.Add(New SQL2.FieldValue("ShopCustomerGUID", shopCustomerGUID))
                _dtSqlFields.Add(New SQL2.FieldValue("ShopInvoiceGUID", shopInvoiceGUID))
                _dtSqlFields.Add(New SQL2.FieldValue("ShopArticleGUID", shopArticleGUID))
                _dtSqlFields.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
                _dtSqlFields.Add(New SQL2.FieldValue("InvoiceNumber", invoiceNumber))
                _dtSqlFields.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
                _dtSqlFields.Add(New SQL2.FieldValue("BrandID", brandID))
                _dtSqlFields.Add(New SQL2.FieldValue("RequestedOn", Date.Now))
                _dtSqlFields.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                _dtSqlFields.Add(New SQL2.FieldValue("LicenseCounter", licenseCounter))
                _dtSqlFields.Add(New SQL2.FieldValue("Factor", factor))
                _dtSqlFields.Add(New SQL2.FieldValue("IsActive", IIf(isActive, 1, 0)))
                ' The trial flag is stored in the IsTestKey column as 1 or 0.
                _dtSqlFields.Add(New SQL2.FieldValue("IsTestKey", IIf(isTrialKey, 1, 0)))
                _dtSqlFields.Add(New SQL2.FieldValue("LicenseDate", licenseDate))
                _dtSqlFields.Add(New SQL2.FieldValue("ValidUntil", validUntil))
                _dtSqlFields.Add(New SQL2.FieldValue("Firstname", shopFirstname))
                _dtSqlFields.Add(New SQL2.FieldValue("Lastname", shopLastname))
                _dtSqlFields.Add(New SQL2.FieldValue("Company", shopCompany))
                _dtSqlFields.Add(New SQL2.FieldValue("CustomerNumber2", shopCustomerNumber2))
                Return SQL2.SaveRow(_dbTableLicenseCodes, _dtSqlFields, "GUID", guid, False)
            End Function

            ''' <summary>
            ''' Loads the key (including its licid renames and de-duplication) and moves licid from
            ''' Registered to Unregistered. Unlike CheckRegisterPhone, it does not check expiry or
            ''' customer number. It returns NotSet when the status update fails or the status is not
            ''' one of the three handled.
            ''' </summary>
            Public Function UnregisterPhone(ByVal licenseKey As String,
                                            ByVal licid As String,
                                            ByVal licid_left As String,
                                            ByVal previousLicId As String) As HelpersAutoprov.Enums.ResponseStatus

                HelpersAutoprov.TraceLog.TraceLogCaller_LicenseKey(licenseKey, "")
                Dim phoneIdStatus As JugglerKey.JugglerKeyPhoneID
                Dim retStatus As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet
                Dim jk As JugglerKey

                'Get corresponding PhoneId
                jk = GetJugglerKey(licenseKey, licid, licid_left, previousLicId)
                If jk.IsActive = True Then
                    'Check if this phone as already registered
                    phoneIdStatus = jk.PhoneIDs.Find(Function(x As JugglerKey.JugglerKeyPhoneID) x.PhoneID = licid)
                    ' The lookup is by licid alone, after GetJugglerKey has already renamed any
                    ' licid_left or previousLicId entries to licid.
                    If Not phoneIdStatus Is Nothing Then
                        'Phone id was found, check if already registered
                        If phoneIdStatus.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Banned Then
                            'Phone is banned
                            retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_banned
                        ElseIf phoneIdStatus.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered Then
                            'Phone was already unregistered
                            retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_already_deregistered
                        ElseIf phoneIdStatus.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered Then
                            ' Only PhoneStatus is written, addressed by the row GUID; the loaded
                            ' jk is not updated because it is discarded afterwards.
                            Dim jugglerFields As New List(Of SQL2.FieldValue)

                            Dim phoneStatus As HelpersAutoprov.Enums.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered
                            jugglerFields.Add(New SQL2.FieldValue("PhoneStatus", CInt(phoneStatus)))
                            If SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, jugglerFields, "GUID", phoneIdStatus.GUID, False) Then
                                'Registered succesfull
                                retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_deregisteration_succeeded
                            End If
                        End If
                    Else
                        'Phone id not found
                        retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_license_combination_not_found
                    End If
                Else
                    ' This also covers a key that was not found, since the empty default key has
                    ' IsActive False.
                    retStatus = HelpersAutoprov.Enums.ResponseStatus.License_is_not_active
                End If

                Return retStatus
            End Function

            ''' <summary>
            ''' Records licid as Unregistered without loading the key or checking its state. The row
            ''' is saved under a freshly generated GUID. The result is
            ''' Phone_deregisteration_succeeded when the save succeeds and NotSet otherwise.
            ''' </summary>
            Public Function UnregisterPhoneForceAdd(ByVal licenseKey As String, ByVal phoneId As String) As HelpersAutoprov.Enums.ResponseStatus
                'If the phoneid is already registered, Update the status
                'Otherwise add the phoneid with UnRegistered as status!
                'It means (the phone has already unregistered the key but the unregisteration message didn't arrived to server
                HelpersAutoprov.TraceLog.TraceLogCaller_LicenseKey(licenseKey, phoneId)
                Dim retStatus As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet
                Dim _dtSqlFields As New List(Of SQL2.FieldValue)

                _dtSqlFields.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                _dtSqlFields.Add(New SQL2.FieldValue("PhoneId", phoneId))
                _dtSqlFields.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(phoneId, Crypt.MD5.MD5Format.Hex)))
                _dtSqlFields.Add(New SQL2.FieldValue("PhoneStatus", CInt(HelpersAutoprov.Enums.PhoneStatus.Unregistered)))
                If SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, _dtSqlFields, "GUID", Common.NewGUID(32), True) Then
                    retStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_deregisteration_succeeded
                End If

                Return retStatus
            End Function

        End Class

#End Region

#End Region

    End Class
End Namespace
