Imports HelpersObnorelPublic
Namespace AutoprovLibs.v1
Public Class KeyRequester
    ''' <summary>
    ''' Picks the default base address that BuildServiceURL uses whenever a caller passes an empty
    ''' serviceURL. As set here, every request without an explicit serviceURL goes to the local
    ''' host.
    ''' </summary>
    Const pUseLocalhost As Boolean = True

#Region "Inner Classes"
    ''' <summary>
    ''' Holds one license record as returned by the service. It is filled only from a DataRow, so
    ''' its fields mirror the column names of the table deserialized in
    ''' GetLicenseCodes_Shop_v2_LIST.
    ''' </summary>
    Public Class LicenseCode
        Public GUID As String
        Public ShopCustomerGUID As String
        Public ShopInvoiceGUID As String
        Public ShopArticleGUID As String
        Public CustomerNumber As String
        Public InvoiceNumber As String

        Public SchemeGUID As String
        Public BrandID As Integer
        Public LicenseKey As String
        Public LicenseCounter As Integer
        Public Factor As Integer
        Public IsActive As Boolean
        Public IsTestKey As Boolean
        Public LicenseDate As DateTime
        Public ValidUntil As DateTime
        Public Firstname As String
        Public Lastname As String
        Public Company As String
        Public CustomerNumber2 As String

        ''' <summary>
        ''' Every column read here except CustomerNumber2 must exist in the row, and its value must
        ''' convert to the field's type. A missing column or a value that cannot convert makes the
        ''' constructor throw, which ends the whole list build.
        ''' </summary>
        Public Sub New(drLicenseCode As DataRow)
            Me.GUID = drLicenseCode("GUID")
            Me.ShopCustomerGUID = drLicenseCode("ShopCustomerGUID")
            Me.ShopInvoiceGUID = drLicenseCode("ShopInvoiceGUID")
            Me.CustomerNumber = drLicenseCode("CustomerNumber")
            Me.InvoiceNumber = drLicenseCode("InvoiceNumber")
            Me.SchemeGUID = drLicenseCode("SchemeGUID")
            Me.BrandID = drLicenseCode("BrandID")
            Me.ShopArticleGUID = drLicenseCode("ShopArticleGUID")

            Me.LicenseKey = drLicenseCode("LicenseKey")
            Me.LicenseCounter = drLicenseCode("LicenseCounter")
            Me.Factor = drLicenseCode("Factor")
            Me.IsActive = drLicenseCode("IsActive")

            Me.IsTestKey = drLicenseCode("IsTestKey")

            Me.LicenseDate = drLicenseCode("LicenseDate")
            Me.ValidUntil = drLicenseCode("ValidUntil")

            Me.Firstname = drLicenseCode("Firstname")
            Me.Lastname = drLicenseCode("Lastname")
            Me.Company = drLicenseCode("Company")

            ' CustomerNumber2 is the one optional column. When the table lacks it, the field keeps
            ' its default of Nothing instead of failing.
            If drLicenseCode.Table.Columns.Contains("CustomerNumber2") Then
                Me.CustomerNumber2 = drLicenseCode("CustomerNumber2")
            End If
        End Sub
    End Class

#End Region

#Region "Namesakes"
    ''' <summary>
    ''' Appends the fixed query directly, so a caller's serviceURL must already end with a slash.
    ''' For example, a base ending in "/Autoprov/" becomes that base plus
    ''' "services.aspx?phone_licensing&amp;sessionid=" followed by the salt key. The salt key goes
    ''' into the URL unchanged.
    ''' </summary>
    Private Shared Function BuildServiceURL(saltKey As String, serviceURL As String) As String
        If serviceURL = "" Then
            serviceURL = IIf(pUseLocalhost, "http://localhost/Autoprovisioning/Interface/", "https://www.service-host.example/Autoprov/")
        End If
        serviceURL &= "services.aspx?phone_licensing"
        serviceURL &= "&sessionid=" & saltKey

        Return serviceURL
    End Function
#End Region

#Region "GetLicenseCodes_Shop_v2"
    ''' <summary>
    ''' Sends request type 4 and turns the reply into LicenseCode objects. The request and the reply
    ''' are both handled with the same saltKey, so the caller must use one key throughout. The HTTP
    ''' helper reports failures through err, and the method still returns a list in every case,
    ''' empty when nothing usable came back.
    ''' </summary>
    Public Shared Function GetLicenseCodes_Shop_v2_LIST(ByRef err As String, timeout As Integer, saltKey As String, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String, Optional serviceURL As String = "") As List(Of LicenseCode)
        Dim postData() As Byte = BuildRequestData_GetLicenseCodes(saltKey, customerGUID, shopCustomerGUID, shopInvoiceGUID)
        Dim fullURL As String = BuildServiceURL(saltKey, serviceURL)

        Dim serverResponseBytes As Byte() = Nothing
        Dim serverResponseCode As Net.HttpStatusCode = Net.HttpStatusCode.OK
        HTTP.RequestPostFromURL(fullURL, postData, timeout, serverResponseBytes, serverResponseCode, err)

        Dim retVal As New List(Of LicenseCode)
        ' An empty or missing body yields an empty list. Callers must check err to tell "no
        ' licenses" from "request failed".
        If Not serverResponseBytes Is Nothing AndAlso serverResponseBytes.Length > 0 Then
            Dim o As Object = Data.DeserializeObject(err, serverResponseBytes, saltKey)
            ' Rows are read only when err is still empty after deserializing and the payload is a
            ' DataTable. Any other object type is ignored without an error.
            If err = "" AndAlso Not o Is Nothing AndAlso TypeOf (o) Is DataTable Then
                For Each drLicenseCode As DataRow In DirectCast(o, DataTable).Rows
                    retVal.Add(New LicenseCode(drLicenseCode))
                Next
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Wraps the list version and passes no serviceURL, so this path always uses the default base
    ''' address chosen by pUseLocalhost.
    ''' </summary>
    Public Shared Function GetLicenseCodes_Shop_v2_DATATABLE(ByRef err As String, timeout As Integer, saltKey As String, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String) As DataTable
        Dim dt As DataTable = Data.ListToDataTable(GetLicenseCodes_Shop_v2_LIST(err, timeout, saltKey, customerGUID, shopCustomerGUID, shopInvoiceGUID), "")
        'these two are only needed for backward-compatibility
        If dt.Columns.Contains("ShopInvoiceGUID") Then dt.Columns("ShopInvoiceGUID").ColumnName = "OrderGUID"
        ' The renames run only when ListToDataTable produced those column names. A table with
        ' other names comes back unchanged.
        If dt.Columns.Contains("ShopArticleGUID") Then dt.Columns("ShopArticleGUID").ColumnName = "ProductGUID"
        Return dt
    End Function
#End Region

#Region "CreateLicenseCode"
    ''' <summary>
    ''' Sends request type 5 and returns the ResponseString from the first reply row, but only when
    ''' that row's ResponseBool is true. In every other case, including an HTTP failure or an
    ''' unexpected payload, the method returns the initial value.
    ''' </summary>
    Public Shared Function CreateLicenseCode_Shop_v2(ByRef err As String, timeout As Integer, phoneLicensingPublicKey As String, saltKey As String, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, customerNumber As String, invoiceNumber As String, brandIndex As Integer, quantity As Integer, licenseDate As Date, validUntil As Date, isTrialKey As Boolean, shopFirstname As String, shopLastname As String, shopCompany As String, shopCustomerNumber2 As String, Optional serviceURL As String = "") As String
        ' Assigning the Boolean True to a String stores the text "True". That text is what callers
        ' receive when no ResponseString is taken from the reply.
        Dim retVal As String = True

        Dim postData() As Byte = BuildRequestData_CreateLicenseCode(saltKey, customerGUID, shopCustomerGUID, shopInvoiceGUID, shopArticleGUID, brandIndex, quantity, licenseDate, validUntil, invoiceNumber, customerNumber, shopFirstname, shopLastname, shopCompany, shopCustomerNumber2, isTrialKey)
        Dim fullURL As String = BuildServiceURL(saltKey, serviceURL)

        Dim serverResponseBytes As Byte() = Nothing
        Dim serverResponseCode As Net.HttpStatusCode = Net.HttpStatusCode.OK
        HTTP.RequestPostFromURL(fullURL, postData, timeout, serverResponseBytes, serverResponseCode, err)

        ' The reply is expected in the shape BuildResponse produces, a single table with
        ' ResponseBool and ResponseString columns. Only row 0 is examined.
        If Not serverResponseBytes Is Nothing AndAlso serverResponseBytes.Length > 0 Then
            Dim o As Object = Data.DeserializeObject(err, serverResponseBytes, saltKey)
            If err = "" AndAlso Not o Is Nothing AndAlso TypeOf (o) Is DataTable Then
                Dim dt As DataTable = DirectCast(o, DataTable)
                If dt.Rows.Count > 0 Then
                    ' If either column is missing or ResponseBool is false, retVal stays at its
                    ' initial text. A ResponseBool value that cannot convert to Boolean makes
                    ' CBool throw.
                    If dt.Columns.Contains("ResponseBool") AndAlso CBool(dt.Rows(0)("ResponseBool")) = True Then
                        If dt.Columns.Contains("ResponseString") Then retVal = dt.Rows(0)("ResponseString")
                    End If
                End If
            End If
        End If
        Return retVal
    End Function
#End Region

#Region "BuildRequestData"
    ''' <summary>
    ''' Builds a one-row "Data" table inside a "Licensing" DataSet. RequestType 4 tells the service
    ''' this is a lookup. The salt key appears both in the row and as the serialization key, and it
    ''' also becomes the sessionid in the URL.
    ''' </summary>
    Private Shared Function BuildRequestData_GetLicenseCodes(saltKey As String, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String) As Byte()
        Dim postData As System.Data.DataSet = New System.Data.DataSet("Licensing")

        'arguments
        Dim dt As DataTable = New DataTable("Data")
        With dt.Columns
            .Add(New DataColumn("RequestType", GetType(Integer)))
            .Add(New DataColumn("SaltKey", GetType(String)))
            .Add(New DataColumn("CustomerGUID", GetType(String)))
            .Add(New DataColumn("ShopCustomerGUID", GetType(String)))
            .Add(New DataColumn("ShopInvoiceGUID", GetType(String)))
            .Add(New DataColumn("IsTest", GetType(Integer)))
        End With

        'data
        Dim dr As DataRow = dt.NewRow
        dr("RequestType") = 4
        dr("SaltKey") = saltKey
        dr("CustomerGUID") = customerGUID
        dr("ShopCustomerGUID") = shopCustomerGUID
        dr("ShopInvoiceGUID") = shopInvoiceGUID
        ' IsTest is always sent as 0 from this class.
        dr("IsTest") = 0
        dt.Rows.Add(dr)

        'ready to return
        postData.Tables.Add(dt)
        Return Data.SerializeDataset(postData, True, saltKey)
    End Function

    ''' <summary>
    ''' Builds the request row for creating a license. Callers' brandIndex is not sent as such; it
    ''' only selects the BrandID and SchemeGUID written into the row.
    ''' </summary>
    Private Shared Function BuildRequestData_CreateLicenseCode(saltKey As String, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, brandIndex As Integer, quantity As Integer, licenseDate As Date, validUntil As Date, invoiceNumber As String, customerNumber As String, shopFirstname As String, shopLastname As String, shopCompany As String, shopCustomerNumber2 As String, isTrialKey As Boolean) As Byte()
        Dim postData As System.Data.DataSet = New System.Data.DataSet("Licensing")

        'arguments
        Dim dt As DataTable = New DataTable("Data")
        With dt.Columns
            .Add(New DataColumn("RequestType", GetType(Integer)))
            .Add(New DataColumn("LicenseKey", GetType(String)))
            .Add(New DataColumn("SaltKey", GetType(String)))
            .Add(New DataColumn("CustomerGUID", GetType(String)))
            .Add(New DataColumn("SchemeGUID", GetType(String)))
            .Add(New DataColumn("ShopCustomerGUID", GetType(String)))
            .Add(New DataColumn("ShopInvoiceGUID", GetType(String)))
            .Add(New DataColumn("ShopArticleGUID", GetType(String)))
            .Add(New DataColumn("InvoiceNumber", GetType(String)))
            .Add(New DataColumn("CustomerNumber", GetType(String)))
            .Add(New DataColumn("BrandID", GetType(Integer)))
            .Add(New DataColumn("Quantity", GetType(Integer)))
            .Add(New DataColumn("LicenseDate", GetType(Date)))
            .Add(New DataColumn("ValidUntil", GetType(Date)))
            .Add(New DataColumn("IsTest", GetType(Integer)))
            .Add(New DataColumn("IsTrialKey", GetType(Integer)))
            .Add(New DataColumn("ShopFirstname", GetType(String)))
            .Add(New DataColumn("ShopLastname", GetType(String)))
            .Add(New DataColumn("ShopCompany", GetType(String)))
            .Add(New DataColumn("ShopCustomerNumber2", GetType(String)))
        End With

        ' Every brandIndex other than 300 keeps these defaults, so an unrecognised index silently
        ' gets brand 12 and the first scheme.
        Dim influxBrandID As Integer = 12
        Dim schemeGUID As String = "8be856dbc5644cffb46724c78a3f6ac4"
        ' Only the exact value 300 switches the pair, giving BrandID 100 together with the second
        ' scheme GUID.
        If brandIndex = 300 Then
            influxBrandID = 100
            schemeGUID = "b45c9d00c8b7478083eb4c58fb73e6bf"
        End If

        'data
        Dim dr As DataRow = dt.NewRow
        dr("RequestType") = 5
        dr("LicenseKey") = "" 'this can now only happen at the repo-server, after calling it from here (can only happen on server-side, because only server-side has stored the keys)
        dr("SaltKey") = saltKey
        dr("CustomerGUID") = customerGUID
        dr("ShopCustomerGUID") = shopCustomerGUID
        dr("ShopInvoiceGUID") = shopInvoiceGUID
        dr("ShopArticleGUID") = shopArticleGUID
        dr("SchemeGUID") = schemeGUID
        dr("BrandID") = influxBrandID
        dr("Quantity") = quantity
        dr("LicenseDate") = licenseDate
        ' A validUntil equal to Nothing, the Date default, is sent as the fixed 1899 sentinel
        ' date. Any other value is stretched to the last second of its day. For example, 14:30 on
        ' some day becomes 00:00 of that day, then 00:00 of the next day, then 23:59:59 of the
        ' original day.
        dr("ValidUntil") = IIf(validUntil = Nothing, New Date(1899, 12, 31), CDate(validUntil).Date.AddDays(1).AddSeconds(-1))
        dr("InvoiceNumber") = invoiceNumber
        dr("CustomerNumber") = customerNumber
        dr("ShopFirstname") = shopFirstname
        dr("ShopLastname") = shopLastname
        dr("ShopCompany") = shopCompany
        dr("ShopCustomerNumber2") = shopCustomerNumber2
        ' The Boolean is sent as 1 or 0 because the column is typed Integer.
        dr("IsTrialKey") = IIf(isTrialKey = True, 1, 0)
        dr("IsTest") = 0
        dt.Rows.Add(dr)

        'ready to return
        postData.Tables.Add(dt)
        Return Data.SerializeDataset(postData, True, saltKey)
    End Function

    ''' <summary>
    ''' Builds the reply format that CreateLicenseCode_Shop_v2 parses: one "Response" row holding
    ''' the request type as an Integer, plus ResponseBool, ResponseString and IsTest. Unlike the
    ''' request builders, it serializes the bare DataTable through SerializeObject rather than a
    ''' DataSet. This matches the DataTable type check on the reading side.
    ''' </summary>
    Public Shared Function BuildResponse(saltKey As String, requestType As HelpersAutoprov.Enums.ServiceRequestType, responseBool As Boolean, responseString As String, isTest As Boolean) As Byte()
        Dim dt As DataTable = New DataTable("Response")
        With dt.Columns
            .Add(New DataColumn("RequestType", GetType(Integer)))
            .Add(New DataColumn("ResponseBool", GetType(Boolean)))
            .Add(New DataColumn("ResponseString", GetType(String)))
            .Add(New DataColumn("IsTest", GetType(Boolean)))
        End With
        Dim dr As DataRow = dt.NewRow
        dr("RequestType") = CInt(requestType)
        dr("ResponseBool") = responseBool
        dr("ResponseString") = responseString
        dr("IsTest") = isTest
        dt.Rows.Add(dr)
        ' The same saltKey must be used here and by the receiver's DeserializeObject call, or the
        ' reply cannot be read back.
        Return Data.SerializeObject("", dt, saltKey)
    End Function
#End Region

End Class
End Namespace
