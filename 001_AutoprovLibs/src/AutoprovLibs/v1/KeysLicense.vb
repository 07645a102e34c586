' Stores and checks license keys and the phone IDs registered against them, using three database
' tables whose names are kept in shared fields. A KeysLicense constructor must run before anything
' else, because every query in the nested Autoprovisioning class reads those shared table names,
' and a later constructor call replaces them for every caller. Reads go through GetJugglerKey,
' which loads the license row, its phone rows and its parameter string into a JugglerKey, and then
' deletes older duplicate phone rows from the database. CheckRegisterPhone writes nothing beyond
' what GetJugglerKey removes and only picks a ResponseStatus. RegPhone, UnregisterPhone and
' UnregisterPhoneForceAdd write phone rows, and the SaveKeyJuggler overloads insert new license
' rows.
Imports HelpersObnorelPublic
Imports AutoprovLibs.v2
Imports HelpersAutoprov

Namespace AutoprovLibs.v1
Public Class KeysLicense
    ''' <summary>
    ''' Shared, not per instance, so the values from the most recently constructed KeysLicense apply
    ''' to every instance and to all Autoprovisioning objects.
    ''' </summary>
    Friend Shared _testVersionDays As Integer
    Friend Shared _publicKey As String
    ''' <summary>
    ''' The three table names used by the license, phone and parameter queries below; they stay
    ''' Nothing until a constructor has run.
    ''' </summary>
    Friend Shared _dbTableLicenseCodes, _dbTableLicenseCodesPhoneIds, _dbTableLicenseCodesParams As String
    ''' <summary>
    ''' Only the nine-argument constructor sets these four, so after the five-argument constructor
    ''' they keep whatever an earlier call left, or Nothing.
    ''' </summary>
    Friend Shared _dbTableCustomers, _dbTableInvoices, _dbTableInvoiceDetails, _dbTableInvoiceUpdates As String

	''' <summary>
	''' Sets the trial length, public key and the three license tables, and leaves the customer and
	''' invoice table names untouched.
	''' </summary>
	Public Sub New(TestVersionDays As Integer, PublicKey As String,
				   dbTable_LicenseCodes As String, dbTable_LicenseCodesPhoneIds As String,
				   dbTable_LicenseCodesParams As String)
		_testVersionDays = TestVersionDays
		_publicKey = PublicKey
		_dbTableLicenseCodes = dbTable_LicenseCodes
		_dbTableLicenseCodesPhoneIds = dbTable_LicenseCodesPhoneIds
		_dbTableLicenseCodesParams = dbTable_LicenseCodesParams
	End Sub
    ''' <summary>
    ''' Sets every shared field, including the customer and invoice tables, overwriting anything an
    ''' earlier instance stored.
    ''' </summary>
    Public Sub New(TestVersionDays As Integer, PublicKey As String,
                   dbTable_LicenseCodes As String, dbTable_LicenseCodesPhoneIds As String, dbTable_LicenseCodesParams As String,
                   dbTable_Customers As String, dbTable_Invoices As String, dbTable_InvoiceDetails As String, dbTable_InvoiceUpdates As String)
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

    ''' <summary>
    ''' Backslashes are doubled first and single quotes second, so a\b becomes a\\b and O'Brien
    ''' becomes O''Brien before the text is placed between quotes in a WHERE clause.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' True when at least one license row carries exactly this key, counted through the same
    ''' escaped equality filter that the lookups use.
    ''' </summary>
    Private Shared Function JugglerKeyExists(licenseKey As String) As Boolean
        Return SQL2.SELECT_COUNT_FROM_TABLE(_dbTableLicenseCodes, String.Format("LicenseKey='{0}'", EscapeSql(licenseKey))) > 0
    End Function

    ''' <summary>
    ''' Plain holder for four reseller customer text fields, filled in one go by its constructor.
    ''' </summary>
    Public Class ResellerCustomer
        Public CustomerNumber, Firstname, Lastname, Company As String

        Public Sub New(_customerNumber As String, _firstname As String, _lastname As String, _company As String)
            CustomerNumber = _customerNumber
            Firstname = _firstname
            Lastname = _lastname
            Company = _company
        End Sub
    End Class


    ''' <summary>
    ''' Builds a key as a two-letter type prefix, a trial digit, two-digit year, one hex month
    ''' digit, two-digit day and twelve requested random characters.
    ''' </summary>
    Public Function GenerateLicenseKey(isJuggler As Boolean, keyDate As DateTime, isTrialKey As Boolean) As String
		Dim str As New System.Text.StringBuilder
		' "AA" marks a key generated with isJuggler True and "BA" one generated with it False.
		str.Append(IIf(isJuggler, "AA", "BA"))
		' The digit is inverted against the flag: "0" for a trial key and "1" for a full key.
		str.Append(IIf(isTrialKey, "0", "1"))
		str.Append(Format(keyDate, "yy"))
		' The month is written in hexadecimal so it always takes one character: month 9 gives "9"
		' and month 11 gives "B".
		str.Append(CInt(Format(keyDate, "MM")).ToString("X").ToUpper)
		str.Append(Format(keyDate, "dd"))
		' With the fixed 8-character prefix, a key for a full key in month 11 on day 5 starts
		' "AA1", then the year, then "B05", followed by the random part.
		str.Append(Common.GetRandomString(12, HelpersObnorelPublic.Enums.RamdomType.All_AllLetters_AllNumbers))
		Return str.ToString
	End Function

	''' <summary>
	''' Writes a phone row keyed by the supplied GUID, storing the MD5 hash of the phone ID next to
	''' the ID itself.
	''' </summary>
	Public Function SaveKeyJugglerPhoneIds(theGUID As String, licenseKey As String, PhoneId As String, PhoneStatus As Integer, CreatedDate As DateTime) As Boolean
		Dim fieldValue As New List(Of SQL2.FieldValue)
		fieldValue.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
		fieldValue.Add(New SQL2.FieldValue("PhoneId", PhoneId))
		fieldValue.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(PhoneId)))
		fieldValue.Add(New SQL2.FieldValue("PhoneStatus", PhoneStatus))
		fieldValue.Add(New SQL2.FieldValue("CreatedDate", CreatedDate))
		Dim result = SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, fieldValue, "GUID", theGUID, False)
		Return result
	End Function

	''' <summary>
	''' Moves every phone row of this key that has raw status 0 to raw status 1, the same two values
	''' RegPhone and UnregisterPhoneForceAdd write; rows with any other status are left alone.
	''' </summary>
	Public Function UnregisterTestPhones(licenseKey As String) As Boolean
		Dim sql = String.Format("UPDATE {0} SET PhoneStatus={1} WHERE LicenseKey='{2}' AND PhoneStatus={3}", _dbTableLicenseCodesPhoneIds, 1, EscapeSql(licenseKey), 0)
		Dim result = SQL2.ExecuteCommand(sql)
		Return result
	End Function


	''' <summary>
	''' Holds the license and phone operations; it has no state of its own and reads only the shared
	''' table names of KeysLicense.
	''' </summary>
	Public Class Autoprovisioning

        ''' <summary>
        ''' In-memory snapshot of one license row together with its phone rows and parsed
        ''' parameters, as built by GetJugglerKey.
        ''' </summary>
        Public Class JugglerKey
            Property GUID As String
			Property CustomerGUID As String
			Property ShopCustomerGUID As String
			Property ShopInvoiceGUID As String
			Property ShopArticleGUID As String
			Property SchemeGUID As String
            Property BrandID As Integer
            Property InvoiceNumber As String
            Property CustomerNumber As String
            Property Firstname As String
            Property Lastname As String
            Property Company As String
            Property ArticleGUID As String
            Property LicenseKey As String
            ''' <summary>
            ''' Raw count as stored in the LicenseCounter column, kept apart from LicenseCounter,
            ''' which is the effective limit worked out in the row constructor.
            ''' </summary>
            Property LicenseCounterOrig As Integer
            Property LicenseCounter As Integer
            Property Factor As Integer
            Property IsActive As Boolean
            Property IsTestKey As Boolean
            Property LicenseDate As DateTime
            Property ValidUntil As DateTime
            Property CreatedDate As DateTime
            ''' <summary>
            ''' Replaced in GetJugglerKey by the list left after duplicate phone IDs are removed.
            ''' </summary>
            Property PhoneIDs As New List(Of JugglerKeyPhoneID)
            Property Params As New List(Of libParams.AprParam)

            ''' <summary>
            ''' Empty key returned by GetJugglerKey when no row matches: IsActive is False, and
            ''' LicenseCounterOrig, Factor and the shop GUIDs are left at their defaults.
            ''' </summary>
            Sub New()
                GUID = ""
                SchemeGUID = ""
                BrandID = 0
                InvoiceNumber = ""
                CustomerNumber = ""
                Firstname = ""
                Lastname = ""
                Company = ""
                ArticleGUID = ""
                LicenseKey = ""
                LicenseCounter = 0
                IsActive = False
                IsTestKey = False
                ' 12/31/1899 serves as the "no date" marker; the code tests Year = 1899 or Year >
                ' 1899 to tell a missing date from a real one.
                LicenseDate = #12/31/1899#
                ValidUntil = #12/31/1899#
                CreatedDate = #12/31/1899#
                PhoneIDs = New List(Of JugglerKeyPhoneID)
                Params = New List(Of libParams.AprParam)
            End Sub


            ''' <summary>
            ''' A column missing from the row gives Nothing instead of an exception, and both
            ''' results pass through Common.NotNullValue with the target type, so older table
            ''' layouts still load.
            ''' </summary>
            Private Function GetDataFieldValue(DR As DataRow, fieldName As String, objType As Type) As Object
				Dim result As Object = Nothing
				If DR.Table.Columns.Contains(fieldName) Then
					result = DR(fieldName)
					' Booleans are converted before the null handling, so a stored 0 or 1 becomes
					' False or True.
					If objType Is GetType(Boolean) Then
						result = CBool(result)
					End If
				End If
                Return Common.NotNullValue(result, objType)
            End Function

			''' <summary>
			''' Fills every field from the license row, then the phone list from the phone table,
			''' then the parameters by parsing the raw Params string.
			''' </summary>
			Public Sub New(_drLicenseCode As DataRow, _dtPhoneIds As DataTable, _params As String)
				GUID = CStr(GetDataFieldValue(_drLicenseCode, "GUID", GetType(String)))
				CustomerGUID = CStr(GetDataFieldValue(_drLicenseCode, "CustomerGUID", GetType(String)))
				ShopCustomerGUID = CStr(GetDataFieldValue(_drLicenseCode, "ShopCustomerGUID", GetType(String)))
				ShopInvoiceGUID = CStr(GetDataFieldValue(_drLicenseCode, "ShopInvoiceGUID", GetType(String)))
				ShopArticleGUID = CStr(GetDataFieldValue(_drLicenseCode, "ShopArticleGUID", GetType(String)))
				SchemeGUID = CStr(GetDataFieldValue(_drLicenseCode, "SchemeGUID", GetType(String)))
                BrandID = CInt(GetDataFieldValue(_drLicenseCode, "BrandID", GetType(Integer)))
                InvoiceNumber = CStr(GetDataFieldValue(_drLicenseCode, "InvoiceNumber", GetType(String)))
                CustomerNumber = CStr(GetDataFieldValue(_drLicenseCode, "CustomerNumber", GetType(String)))
                Firstname = CStr(GetDataFieldValue(_drLicenseCode, "Firstname", GetType(String)))
                Lastname = CStr(GetDataFieldValue(_drLicenseCode, "Lastname", GetType(String)))
                Company = CStr(GetDataFieldValue(_drLicenseCode, "Company", GetType(String)))
                ArticleGUID = CStr(GetDataFieldValue(_drLicenseCode, "ArticleGUID", GetType(String)))
                LicenseKey = CStr(GetDataFieldValue(_drLicenseCode, "LicenseKey", GetType(String)))
                LicenseCounterOrig = CInt(GetDataFieldValue(_drLicenseCode, "LicenseCounter", GetType(Integer)))
                Factor = CInt(GetDataFieldValue(_drLicenseCode, "Factor", GetType(Integer)))
                IsActive = CBool(GetDataFieldValue(_drLicenseCode, "IsActive", GetType(Boolean)))
				LicenseDate = CDate(GetDataFieldValue(_drLicenseCode, "LicenseDate", GetType(Date)))
                ValidUntil = CDate(GetDataFieldValue(_drLicenseCode, "ValidUntil", GetType(Date)))
                CreatedDate = CDate(GetDataFieldValue(_drLicenseCode, "CreatedDate", GetType(Date)))

				' A key counts as a test key when its flag is set or when it carries a real expiry
				' date, so every time-limited key is treated as a test key.
				IsTestKey = CBool(GetDataFieldValue(_drLicenseCode, "IsTestKey", GetType(Boolean)) Or ValidUntil.Year > 1899)

                ' Only keys without an expiry date get the factor applied: a stored counter of 3
                ' with factor 2 allows 6 phones, while a dated key keeps its stored counter
                ' unchanged.
                LicenseCounter = CInt(IIf(ValidUntil.Year = 1899, Math.Ceiling(CDec(LicenseCounterOrig * Factor)), LicenseCounterOrig))


                ' Unlike the license row, phone columns are read directly, so each phone row needs
                ' non-null GUID, LicenseKey, PhoneId, PhoneStatus and CreatedDate, or the
                ' conversion throws.
                For Each phoneDR As DataRow In _dtPhoneIds.Rows
					Dim item As New JugglerKeyPhoneID
					item.GUID = CStr(phoneDR.Item("GUID"))
					item.LicenseKey = CStr(phoneDR.Item("LicenseKey"))
					item.PhoneID = CStr(phoneDR.Item("PhoneId"))
					' The stored integer is cast straight to the PhoneStatus enum, so a raw value
					' with no named member is kept as an unnamed enum value.
					item.PhoneStatus = CType(CInt(phoneDR.Item("PhoneStatus")), HelpersAutoprov.Enums.PhoneStatus)
					item.CreatedDate = CDate(phoneDR.Item("CreatedDate"))
					PhoneIDs.Add(item)
                Next
                Dim prms = New libParams(_params)
                Params = prms.AprParams

            End Sub

            ''' <summary>
            ''' One phone row of a key; CreatedDate decides which row survives when the same phone
            ''' appears more than once.
            ''' </summary>
            Class JugglerKeyPhoneID
                Property GUID As String
                Property LicenseKey As String
                Property PhoneID As String
                Property PhoneStatus As HelpersAutoprov.Enums.PhoneStatus
                Property CreatedDate As DateTime
            End Class

        End Class


        ''' <summary>
        ''' Looks a key up by its text alone and ignores its scheme; when nothing matches, the empty
        ''' default JugglerKey is returned, never Nothing.
        ''' </summary>
        Public Function GetJugglerKey(licenseKey As String) As JugglerKey
			Dim result As New JugglerKey
			Dim dr As DataRow
			dr = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(_dbTableLicenseCodes, String.Format("LicenseKey='{0}'", EscapeSql(licenseKey)), True)
			If dr IsNot Nothing Then
				Dim dt As DataTable
				' Phone rows are selected with the LicenseKey value stored in the row, not the
				' caller's argument.
				dt = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(_dbTableLicenseCodesPhoneIds, String.Format("LicenseKey='{0}'", EscapeSql(Convert.ToString(dr.Item("LicenseKey")))), "")
				' Parameters are linked by the license row's GUID rather than by the key text.
				Dim params = CStr(HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(_dbTableLicenseCodesParams, "Params", String.Format("LicenseCodeGUID='{0}'", EscapeSql(Convert.ToString(dr.Item("GUID")))), GetType(String)))
				result = New JugglerKey(dr, dt, params)
			End If
			' Runs on every lookup, so reading a key can delete phone rows from the database; on
			' the empty default key the phone list is empty and nothing happens.
			RemoveDuplicatedPhoneIDs(result)
			Return result
		End Function
		''' <summary>
		''' Same lookup, also limited to one scheme, or to either of two schemes when a parent tag
		''' is given.
		''' </summary>
		Public Function GetJugglerKey(licenseKey As String, schemeGUID As String, parentTagStr As String) As JugglerKey

            Dim result As New JugglerKey
            Dim dr As DataRow
            Dim sql As New Text.StringBuilder

            sql.AppendFormat("LicenseKey='{0}'", EscapeSql(licenseKey))
            ' With an empty parent tag only rows of the given scheme match; otherwise rows whose
            ' SchemeGUID equals either the scheme or the parent tag match.
            If parentTagStr = "" Then
                sql.AppendFormat(" AND SchemeGUID='{0}'", EscapeSql(schemeGUID))
            Else
                sql.AppendFormat(" AND SchemeGUID IN ('{0}','{1}')", EscapeSql(schemeGUID), EscapeSql(parentTagStr))
            End If

            dr = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(_dbTableLicenseCodes, sql.ToString(), True)

            If dr IsNot Nothing Then
                Dim dt As DataTable
                dt = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(_dbTableLicenseCodesPhoneIds, String.Format("LicenseKey='{0}'", EscapeSql(Convert.ToString(dr.Item("LicenseKey")))), "")
                Dim params = CStr(HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(_dbTableLicenseCodesParams, "Params", String.Format("LicenseCodeGUID='{0}'", EscapeSql(Convert.ToString(dr.Item("GUID")))), GetType(String)))
                result = New JugglerKey(dr, dt, params)
            End If

            RemoveDuplicatedPhoneIDs(result)

            Return result


        End Function

        ''' <summary>
        ''' Keeps one row per phone ID, the newest by CreatedDate, deletes the GUIDs of the older
        ''' rows in one statement, and replaces the key's phone list with the survivors.
        ''' </summary>
        Private Sub RemoveDuplicatedPhoneIDs(ByRef jugglerKey As JugglerKey)
            ' Newest-first order means the first row seen for a phone ID is the one kept;
            ' OrderByDescending is stable, so among equal dates the row listed first wins.
            Dim sorted = jugglerKey.PhoneIDs.OrderByDescending(Function(x) x.CreatedDate)
			Dim result As New List(Of JugglerKey.JugglerKeyPhoneID)
			Dim listDuplicates As New System.Collections.ArrayList
			For Each item In sorted
				' If phone X has rows created at t1 and at a later t2, the t2 row is added here
				' and the t1 row's GUID goes to the delete list.
				If result.Find(Function(x) x.PhoneID = item.PhoneID) Is Nothing Then
					result.Add(item)
				Else
					listDuplicates.Add(EscapeSql(item.GUID))
				End If
			Next
			' The DELETE is skipped when there are no duplicates, so a key without repeated phone
			' IDs causes no write.
			If listDuplicates.Count > 0 Then
				Dim sql = String.Format("DELETE FROM {0} WHERE GUID IN ({1})", _dbTableLicenseCodesPhoneIds, Common.ArrayToString(listDuplicates, ",", "'", "'"))
				SQL2.ExecuteCommand(sql)
			End If
			' Assigning through ByRef replaces the caller's list; the same JugglerKey object is
			' changed in place.
			jugglerKey.PhoneIDs = result
		End Sub


        ''' <summary>
        ''' Compares customer numbers after removing one leading "7107-" from each, so "7107-123"
        ''' matches "123"; only the incoming value is trimmed.
        ''' </summary>
        Public Function CustomerNumberMatches(inCustomerNumber As String, licenseCustomerNumber As String) As Boolean
            inCustomerNumber = Trim(inCustomerNumber)
            ' Replace with start 1 and count 1 removes only the first occurrence, which StartsWith
            ' has shown to be the prefix.
            If inCustomerNumber > "" AndAlso inCustomerNumber.StartsWith("7107-") Then inCustomerNumber = Replace(inCustomerNumber, "7107-", "", 1, 1)
            If licenseCustomerNumber > "" AndAlso licenseCustomerNumber.StartsWith("7107-") Then licenseCustomerNumber = Replace(licenseCustomerNumber, "7107-", "", 1, 1)
            Return inCustomerNumber = licenseCustomerNumber
        End Function

        ''' <summary>
        ''' Decides the registration status for one phone without writing anything itself; checks
        ''' run in a fixed order and the first failing one decides the result.
        ''' </summary>
        Public Function CheckRegisterPhone(customerNumber As String, licenseKey As String, phoneId As String, dontCheckLicenseCount As Boolean) As HelpersAutoprov.Enums.ResponseStatus
            Dim result = HelpersAutoprov.Enums.ResponseStatus.NotSet
            Dim jk = GetJugglerKey(licenseKey)

            ' An unknown key yields the empty default JugglerKey, whose IsActive is False, so it
            ' stops here with License_is_not_active.
            If Not jk.IsActive Then Return HelpersAutoprov.Enums.ResponseStatus.License_is_not_active
            ' A key expires only if it has a real ValidUntil date already in the past; the 1899
            ' marker never expires.
            If jk.ValidUntil.Year > 1899 AndAlso jk.ValidUntil < Now() Then Return HelpersAutoprov.Enums.ResponseStatus.License_is_expired
            If Not CustomerNumberMatches(customerNumber, jk.CustomerNumber) Then Return HelpersAutoprov.Enums.ResponseStatus.Customer_does_not_match

            Dim registeredCount = 0
            Dim dbRecord As JugglerKey.JugglerKeyPhoneID = Nothing
            ' Counts every registered phone of the key and picks out the record for this phone in
            ' the same pass.
            For Each item In jk.PhoneIDs
                If item.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered Then registeredCount += 1
                If item.PhoneID = phoneId Then dbRecord = item
            Next
            ' Skips the count and the phone's own status: once the active, expiry and customer
            ' checks pass, even a banned or registered phone gets Phone_reregisteration_succeeded.
            If dontCheckLicenseCount Then Return HelpersAutoprov.Enums.ResponseStatus.Phone_reregisteration_succeeded

            ' A new phone fits only while fewer than LicenseCounter phones are registered: with a
            ' limit of 3, two registered phones allow it and three give
            ' Max_number_of_licenses_reached.
            If dbRecord Is Nothing Then
                'phoneid is new
                If registeredCount < jk.LicenseCounter Then
                    Return HelpersAutoprov.Enums.ResponseStatus.Phone_new_registeration_succeeded
                Else

                    Return HelpersAutoprov.Enums.ResponseStatus.Max_number_of_licenses_reached
                End If
            Else
                'phone exists
                If dbRecord.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered Then
                    Return HelpersAutoprov.Enums.ResponseStatus.Phone_already_registered
                ElseIf dbRecord.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Banned Then
                    Return HelpersAutoprov.Enums.ResponseStatus.Phone_banned
                ElseIf dbRecord.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered Then
                    ' The unregistered phone is not yet counted, so it gets back in only if a slot
                    ' is free, under the same limit as a new phone.
                    If registeredCount < jk.LicenseCounter Then
                        Return HelpersAutoprov.Enums.ResponseStatus.Phone_reregisteration_succeeded
                    Else
                        Return HelpersAutoprov.Enums.ResponseStatus.Max_number_of_licenses_reached
                    End If
                End If
            End If

            ' Reached only when an existing phone has a status other than registered, banned or
            ' unregistered, which returns NotSet.
            Return result
        End Function


        ''' <summary>
        ''' Thin wrapper that passes every argument to the shorter SaveKeyJuggler overload.
        ''' </summary>
        Public Function SetJugglerKey(customerNumber As String, articleGUID As String, licenseKey As String, licenseCounter As Integer, isActive As Boolean,
                                      licenseDate As DateTime, validUntil As DateTime, isTestKey As Boolean) As Boolean
            Return SaveKeyJuggler(customerNumber, articleGUID, licenseKey, licenseCounter, isActive, licenseDate, validUntil, isTestKey)
		End Function

		''' <summary>
		''' Inserts a license row under a fresh 32-character GUID without shop or scheme data, with
		''' a fixed factor of 1.0.
		''' </summary>
		Public Function SaveKeyJuggler(customerNumber As String, articleGUID As String, licenseKey As String, licenseCounter As Integer, isActive As Boolean,
									   licenseDate As DateTime, validUntil As DateTime,
									   isTestKey As Boolean) As Boolean
			Dim fieldsValues As New List(Of SQL2.FieldValue)
			Dim theGUID As String = Common.NewGUID(32)
			' An unset DateTime (its default value) is stored as the 1899 marker, which readers
			' treat as "no expiry" and which also leads to the factor being applied.
			If validUntil = CDate(Nothing) Then
				validUntil = #12/31/1899#
			End If

			Dim factor As Double = 1.0
			'There is no discount for the time being

			fieldsValues.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
			fieldsValues.Add(New SQL2.FieldValue("ArticleGUID", articleGUID))
			fieldsValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
			fieldsValues.Add(New SQL2.FieldValue("LicenseCounter", licenseCounter))
			fieldsValues.Add(New SQL2.FieldValue("Factor", factor))
			fieldsValues.Add(New SQL2.FieldValue("IsActive", IIf(isActive, 1, 0)))
			fieldsValues.Add(New SQL2.FieldValue("IsTestKey", IIf(isTestKey, 1, 0)))
			fieldsValues.Add(New SQL2.FieldValue("LicenseDate", licenseDate))
			fieldsValues.Add(New SQL2.FieldValue("ValidUntil", validUntil))
			' Each call writes a new row under a new GUID; nothing here checks whether the key
			' text already exists.
			Dim result = SQL2.SaveRow(_dbTableLicenseCodes, fieldsValues, "GUID", theGUID, False)
			Return result
		End Function

		''' <summary>
		''' Finds the key already issued for one shop customer, invoice and article combination; the
		''' customer GUID argument does not take part in the filter.
		''' </summary>
		Public Function GetExistingLicenseKey(customerGUID As String,
											  shopCustomerGUID As String,
											  shopInvoiceGUID As String,
											  shopArticleGUID As String,
											  customerNumber As String,
											  invoiceNumber As String) As String
			Dim sql As New Text.StringBuilder
			sql.AppendFormat("SELECT LicenseKey FROM {0}", _dbTableLicenseCodes)
			sql.AppendFormat(" WHERE ShopCustomerGUID='{0}'", EscapeSql(shopCustomerGUID))
			sql.AppendFormat(" AND ShopInvoiceGUID='{0}'", EscapeSql(shopInvoiceGUID))
			sql.AppendFormat(" AND ShopArticleGUID='{0}'", EscapeSql(shopArticleGUID))
			sql.AppendFormat(" AND CustomerNumber='{0}'", EscapeSql(customerNumber))
			sql.AppendFormat(" AND InvoiceNumber='{0}'", EscapeSql(invoiceNumber))
			' Oldest first, so when several rows match, the scalar read returns the earliest key.
			sql.Append(" ORDER BY CreatedDate ASC")
			' The scalar result is converted with CStr; what comes back when no row matches
			' depends on SELECT_SCALAR_FROM_TABLE.
			Return CStr(SQL2.SELECT_SCALAR_FROM_TABLE(sql.ToString, GetType(String)))
		End Function

        ''' <summary>
        ''' Full insert used with shop data: it stores the shop and invoice identifiers, scheme,
        ''' brand, customer names and the caller's factor alongside the key fields.
        ''' </summary>
        Public Function SaveKeyJuggler(customerGUID As String,
                                       shopCustomerGUID As String,
                                       shopInvoiceGUID As String,
                                       shopArticleGUID As String,
                                       customerNumber As String,
                                       invoiceNumber As String,
                                       schemeGUID As String,
                                       brandID As Integer,
                                       licenseKey As String,
                                       licenseCounter As Integer,
                                       factor As Double,
                                       isActive As Boolean,
                                       licenseDate As DateTime,
                                       validUntil As DateTime,
                                       isTrialKey As Boolean,
                                       shopFirstname As String,
											   shopLastname As String,
											   shopCompany As String,
											   shopCustomerNumber2 As String) As Boolean

            Dim fieldsValues As New List(Of SQL2.FieldValue)
            Dim theGUID As String = Common.NewGUID(32)
			' Same default-date rule as the shorter overload: an unset ValidUntil becomes the 1899
			' "no expiry" marker.
			If validUntil = CDate(Nothing) Then
				validUntil = #12/31/1899#
            End If

            fieldsValues.Add(New SQL2.FieldValue("CustomerGUID", customerGUID))
            fieldsValues.Add(New SQL2.FieldValue("ShopCustomerGUID", shopCustomerGUID))
            fieldsValues.Add(New SQL2.FieldValue("ShopInvoiceGUID", shopInvoiceGUID))
            fieldsValues.Add(New SQL2.FieldValue("ShopArticleGUID", shopArticleGUID))
            fieldsValues.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
            fieldsValues.Add(New SQL2.FieldValue("InvoiceNumber", invoiceNumber))
            fieldsValues.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            fieldsValues.Add(New SQL2.FieldValue("BrandID", brandID))
            ' RequestedOn is stamped with the server's local time at the moment of the insert.
            fieldsValues.Add(New SQL2.FieldValue("RequestedOn", DateTime.Now))

            fieldsValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            fieldsValues.Add(New SQL2.FieldValue("LicenseCounter", licenseCounter))
            fieldsValues.Add(New SQL2.FieldValue("Factor", factor))
            fieldsValues.Add(New SQL2.FieldValue("IsActive", IIf(isActive, 1, 0)))
            fieldsValues.Add(New SQL2.FieldValue("IsTestKey", IIf(isTrialKey, 1, 0)))
            fieldsValues.Add(New SQL2.FieldValue("LicenseDate", licenseDate))
            fieldsValues.Add(New SQL2.FieldValue("ValidUntil", validUntil))
			fieldsValues.Add(New SQL2.FieldValue("Firstname", shopFirstname))
			fieldsValues.Add(New SQL2.FieldValue("Lastname", shopLastname))
			fieldsValues.Add(New SQL2.FieldValue("Company", shopCompany))
			fieldsValues.Add(New SQL2.FieldValue("CustomerNumber2", shopCustomerNumber2))
            ' A fresh GUID per call means repeating the call for the same invoice adds another
            ' row.
            Dim result = SQL2.SaveRow(_dbTableLicenseCodes, fieldsValues, "GUID", theGUID, False)
            Return result
        End Function


        ''' <summary>
        ''' Marks a phone as registered for a key, first moving an existing row from the older ID
        ''' licid_left to licid when licid itself is not yet stored.
        ''' </summary>
        Public Function RegPhone(licenseKey As String, licid As String, licid_left As String) As Boolean

            Dim jk = GetJugglerKey(licenseKey)

            Dim jkKey As JugglerKey.JugglerKeyPhoneID = Nothing
            Dim result = False

            ' A match on licid takes precedence, so licid_left is only tried when licid has no
            ' row.
            jkKey = jk.PhoneIDs.Find(Function(x) x.PhoneID = licid)

            If jkKey Is Nothing Then
                jkKey = jk.PhoneIDs.Find(Function(x) x.PhoneID = licid_left)
                If jkKey IsNot Nothing Then
                    ' The in-memory ID changes only if the database update reports success, so a
                    ' failed update leaves the row under licid_left for the write below.
                    If Queries.Licensing.UpdatePhoneID(jkKey.GUID, licid) Then
                        jkKey.PhoneID = licid
                    End If
                End If
            End If

            'And set also lastVersionUpdate to the actual date
            Dim fieldsValues As New List(Of SQL2.FieldValue)
            ' The status is set to raw 0 whatever the row held before, and LastVersionUpdate is
            ' refreshed on every call.
            fieldsValues.Add(New SQL2.FieldValue("PhoneStatus", 0))
			fieldsValues.Add(New SQL2.FieldValue("LastVersionUpdate", Now))

			' With no matching row, including for an unknown key whose phone list is empty, a new
			' row is built with its own GUID, the key, the phone ID, its MD5 hash and creation
			' time.
			If jkKey Is Nothing OrElse jkKey.GUID = "" Then
				Dim theNewKeyGUID = Common.NewGUID(32)
				fieldsValues.Add(New SQL2.FieldValue("GUID", theNewKeyGUID))
				fieldsValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
				fieldsValues.Add(New SQL2.FieldValue("PhoneId", licid))
				fieldsValues.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(licid)))
				fieldsValues.Add(New SQL2.FieldValue("CreatedDate", Now))

				result = SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, fieldsValues, "GUID", theNewKeyGUID, False)
			Else
				' Existing rows keep their GUID, key and ID; only status and LastVersionUpdate are
				' written.
				result = SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, fieldsValues, "GUID", jkKey.GUID, False)
			End If

			Return result

		End Function


		''' <summary>
		''' Sets a registered phone to unregistered, using the same licid and licid_left lookup and
		''' migration as RegPhone, and reports the outcome as a ResponseStatus.
		''' </summary>
		Public Function UnregisterPhone(licenseKey As String, licid As String, licid_left As String) As HelpersAutoprov.Enums.ResponseStatus

            Dim result = HelpersAutoprov.Enums.ResponseStatus.NotSet
            Dim jk = GetJugglerKey(licenseKey)

			' Only the active flag is checked here; expiry and customer number are not.
			If Not jk.IsActive Then Return HelpersAutoprov.Enums.ResponseStatus.License_is_not_active
			Dim dbRecord As JugglerKey.JugglerKeyPhoneID = Nothing

            dbRecord = jk.PhoneIDs.Find(Function(x) x.PhoneID = licid)

            ' Falls back to licid_left and, when the ID update succeeds, renames the record to
            ' licid before its status is examined.
            If dbRecord Is Nothing Then
                dbRecord = jk.PhoneIDs.Find(Function(x) x.PhoneID = licid_left)
                If dbRecord IsNot Nothing Then
                    If Queries.Licensing.UpdatePhoneID(dbRecord.GUID, licid) Then
                        dbRecord.PhoneID = licid
                    End If
                End If
            End If

            If dbRecord IsNot Nothing Then
                ' Banned and already unregistered phones are reported and left unchanged; only a
                ' registered phone is written.
                If dbRecord.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Banned Then
                    result = HelpersAutoprov.Enums.ResponseStatus.Phone_banned
                ElseIf dbRecord.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered Then
                    result = HelpersAutoprov.Enums.ResponseStatus.Phone_already_deregistered
                ElseIf dbRecord.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered Then
                    Dim fieldsValues As New List(Of SQL2.FieldValue)
                    Dim phoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered
                    fieldsValues.Add(New SQL2.FieldValue("PhoneStatus", CInt(phoneStatus)))

                    ' If the save fails, result stays NotSet instead of reporting success.
                    If SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, fieldsValues, "GUID", dbRecord.GUID, False) Then
                        result = HelpersAutoprov.Enums.ResponseStatus.Phone_deregisteration_succeeded
                    End If
                End If
            Else
                'phone license was not found
                result = HelpersAutoprov.Enums.ResponseStatus.Phone_license_combination_not_found
            End If

            Return result

        End Function

        ''' <summary>
        ''' Writes a new unregistered row (raw status 1) for this key and phone under a fresh GUID,
        ''' without loading the key or checking for an existing row of that phone.
        ''' </summary>
        Public Function UnregisterPhoneForceAdd(licenseKey As String, phoneId As String) As HelpersAutoprov.Enums.ResponseStatus
            Dim result = HelpersAutoprov.Enums.ResponseStatus.NotSet
            Dim fieldsValues As New List(Of SQL2.FieldValue)
            fieldsValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            fieldsValues.Add(New SQL2.FieldValue("PhoneId", phoneId))
            fieldsValues.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(phoneId)))
            fieldsValues.Add(New SQL2.FieldValue("PhoneStatus", 1))

            ' Unlike the other SaveRow calls, this one passes True as the last argument; NotSet is
            ' returned when the save fails.
            If SQL2.SaveRow(_dbTableLicenseCodesPhoneIds, fieldsValues, "GUID", Common.NewGUID(32), True) Then
                result = HelpersAutoprov.Enums.ResponseStatus.Phone_deregisteration_succeeded
            End If
            Return result
        End Function


        ''' <summary>
        ''' Returns the most recently stamped key that links this customer number to this phone ID
        ''' through the phone table.
        ''' </summary>
        Public Function GetLicenseKey(customerNumber As String, phoneId As String) As String
            ' Either value empty returns an empty string at once, so no query runs without both
            ' filters.
            If customerNumber = "" Or phoneId = "" Then Return ""
            Dim sql As New Text.StringBuilder
            sql.Append("SELECT KJP.LicenseKey")

            ' Joins license rows to phone rows on LicenseKey so the customer number comes from the
            ' license and the phone ID from the phone row.
            sql.AppendFormat(" FROM {0} as KJ, {1} KJP", _dbTableLicenseCodes, _dbTableLicenseCodesPhoneIds)
            sql.AppendFormat(" WHERE KJ.CustomerNumber = '{0}'", EscapeSql(customerNumber))
            sql.Append(" AND KJ.LicenseKey = KJP.LicenseKey")
            sql.Append(" AND LENGTH(KJP.PhoneId)>0")
            sql.AppendFormat(" AND KJP.PhoneId='{0}'", EscapeSql(phoneId))
            ' Newest RoboTimeStamp first, so the scalar read picks the latest matching phone row's
            ' key.
            sql.Append(" ORDER BY KJP.RoboTimeStamp DESC")
            Return CStr(SQL2.SELECT_SCALAR_FROM_TABLE(sql.ToString, GetType(String)))
        End Function

    End Class


    ''' <summary>
    ''' Test keys always get 1.0; other keys get a factor that falls as the counter rises: below 3
    ''' gives 2, 3 to 5 gives 1.5, 6 to 10 gives 1.35, 11 to 20 gives 1.2, and 21 or more gives 1.1.
    ''' </summary>
    Public Shared Function GetFactor(isTestKey As Boolean, licenseCounter As Integer) As Double
        Dim result As Double = 1.0
        If isTestKey = False Then

            ' The bands are checked in rising order, so a counter of 4 fails the first test and
            ' takes 1.5, and zero or negative counters fall into the factor 2 band.
            If licenseCounter < 3 Then
                result = 2
            ElseIf licenseCounter < 6 Then
                result = 1.5
            ElseIf licenseCounter < 11 Then
                result = 1.35
            ElseIf licenseCounter < 21 Then
                result = 1.2
            Else
                result = 1.1  'new discount
            End If

        End If
        Return result
    End Function

End Class
End Namespace
