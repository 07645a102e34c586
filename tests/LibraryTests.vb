Imports System.IO
Imports System.Web
Imports AutoprovLibs
Imports AutoprovLibs.v1
Imports AutoprovLibs.v2
Imports AutoprovLibs.v2.Database
Imports AutoprovLibs.v2.Structures

' Configuration, lookups, licence codes and device polls, each from its public call.
Public Class LibraryTests
    ''' <summary>
    ''' xUnit creates a new instance for each Fact, so Start runs before every test.
    ''' </summary>
    Public Sub New()
        Start()
    End Sub

    <Fact>
    Public Sub GetConfig_makes_defaults_reads_back_and_replaces_an_unreadable_file()
        ' The test rewrites the real config file and its backup, so saved keeps the file's text
        ' for the Finally block to put back, whichever assertion fails.
        Dim path As String = AutoprovLibs.v2.Config.GetConfigFilePath()
        Dim backup As String = "C:\NinjaAutoprovAppData\config.bkp.ini"
        Dim saved As String = File.ReadAllText(path)
        Try
            ' With neither file present, GetConfig(True) must build defaults: a poll counter timer
            ' of 120, exactly one server sync of type PhoneLicensesSync, a written config file and
            ' no backup.
            File.Delete(path) : File.Delete(backup)
            Dim made As Structures.Config = AutoprovLibs.v2.Config.GetConfig(True)
            Assert.Equal(120, made.PollCounterTimer)
            Assert.Equal(SyncServiceType.PhoneLicensesSync, made.ServerSyncs.Single().Type)
            Assert.True(File.Exists(path))
            Assert.False(File.Exists(backup))
            ' Saving a changed value and then reading with True gives that value back from disk.
            made.PollCounterTimer = 7
            Assert.True(AutoprovLibs.v2.Config.SaveConfig(made))
            Assert.Equal(7, AutoprovLibs.v2.Config.GetConfig(True).PollCounterTimer)
            ' With False, two calls return the very same object, so the cached config is reused
            ' rather than read again.
            Assert.Same(AutoprovLibs.v2.Config.GetConfig(False), AutoprovLibs.v2.Config.GetConfig(False))
            ' The backup is deleted first so the checks below can see which text it ends up
            ' holding. An unreadable file then gives the defaults again.
            File.Delete(backup) : File.WriteAllText(path, "not xml")
            Assert.Equal(120, AutoprovLibs.v2.Config.GetConfig(True).PollCounterTimer)
            File.WriteAllText(path, "broken again")
            ' After a second unreadable file the backup still holds the first one's text, so a
            ' later failure does not overwrite an existing backup.
            AutoprovLibs.v2.Config.GetConfig(True)
            Assert.Equal("not xml", File.ReadAllText(backup))
            ' Inside the try, converting with False is expected to give no connections. Once the
            ' real file is restored, converting with True gives exactly one, of index 0.
            Assert.Empty(AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(False))
        Finally
            ' Restores the config file and removes the backup, so later tests see the config they
            ' started with.
            File.WriteAllText(path, saved) : File.Delete(backup)
        End Try
        Assert.Equal(0, AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(True).Single().Index)
    End Sub

    <Fact>
    Public Sub Lookups_find_schemes_credentials_groups_and_params()
        ' NewScheme returns the new scheme's GUID, and the scheme is found both by that GUID and
        ' by its phoneId.
        Dim guid As String = NewScheme("lookup-" & Common.NewGUID(6), "a=1", "b=2")
        Dim scheme As DB.Scheme = Queries.Scheme.GetScheme(guid)
        Assert.Equal(guid, Queries.Scheme.GetScheme(scheme.phoneId).GUID)
        Assert.Equal(7, scheme.brandId)
        ' An id containing a quote gives an empty scheme (GUID "") rather than an error.
        Assert.True(Queries.Scheme.GetScheme("o'missing").GUID = "")

        Dim account As String = Common.NewGUID(32)
        ' Of two credential rows for one account, only the one with CredentialsIndex 1 is expected
        ' back.
        NewRow("ninja_account_credentials", "accountGUID", account, "CredentialsIndex", 1, "Username", "u1")
        NewRow("ninja_account_credentials", "accountGUID", account, "CredentialsIndex", 0, "Username", "u0")
        Assert.Equal("u1", Queries.Accounts.GetAccountCredentials(account).Single().Username)

        Dim group As String = NewRow("ninja_groups", "Params", "g=1")
        Assert.Equal("g=1", Queries.Params.GetGroupParams(group))
        ' For non-standard parameters the lookup returns "b=2", the second of the parameter texts
        ' NewScheme was given.
        Assert.Equal("b=2", Queries.Params.GetParams(guid, "", ParamsTypes.Non_Standard_Parameters, MessageTypes.All))
    End Sub

    <Fact>
    Public Sub Values_with_a_backslash_and_a_quote_are_found_as_stored()
        ' MySQL and MariaDB treat a backslash inside a string literal as an escape by default, so
        ' a value holding a backslash and a quote checks that each lookup matches the stored text
        ' exactly. The GUID suffix makes the value unique on every run.
        Dim value As String = "a\'b" & Common.NewGUID(6)
        NewRow("ninja_params", "SchemeGUID", value, "paramsType", 1, "Params", "p=1")
        ' The same value is found through Queries2.XWCG.getParams, whose result is read by column
        ' name.
        Assert.Equal("p=1", Queries2.XWCG.getParams(value, "", ParamsTypes.Non_Standard_Parameters, MessageTypes.All)("Params"))
        NewRow("ninja_files", "SchemeGUID", value, "FileName", "f.txt")
        Assert.Equal("f.txt", Queries.DB.Files.GetFiles(value, True).Single().FileName)
        ' NewRow returns the new row's GUID, which is used below to read the row back through a
        ' parameter.
        Dim phone As String = NewRow("ninja_keys_license_codes_phoneids", "LicenseKey", value, "PhoneId", value)
        ' The phone id is changed to another text with a backslash and a quote, and the read-back
        ' through @p0 must show it stored exactly.
        Assert.True(Queries.Licensing.UpdatePhoneID(value, value, "c\'d"))
        Assert.Equal("c\'d", SQL2.SELECT_ROW_FROM_TABLE("ninja_keys_license_codes_phoneids", "GUID=@p0", True, phone)("PhoneId"))
    End Sub

    <Fact>
    Public Sub Error_params_fall_back_to_the_global_error_params()
        ' The DELETE runs first so that rows from earlier runs do not decide which error params
        ' come back.
        SQL2.ExecuteCommand("DELETE FROM ninja_params WHERE paramsType=2")
        NewRow("ninja_params", "paramsType", ParamsTypes.ErrorParams, "messageType", MessageTypes.GlobalError, "Params", "error=global")
        ' With only a GlobalError row, a request for All from a scheme id that has no rows of its
        ' own falls back to the global row.
        Assert.Equal("error=global", Queries.Params.GetParams("any", "", ParamsTypes.ErrorParams, MessageTypes.All))
        NewRow("ninja_params", "paramsType", ParamsTypes.ErrorParams, "messageType", MessageTypes.All, "Params", "error=all")
        ' Once an All row exists, that row is returned instead of the global one.
        Assert.Equal("error=all", Queries.Params.GetParams("any", "", ParamsTypes.ErrorParams, MessageTypes.All))
    End Sub

    <Fact>
    Public Sub The_licensing_service_refuses_codes()
        Dim err As String = ""
        ' Against LicensingUrl, the list call returns no codes and leaves err at "".
        Assert.Empty(KeyRequester.GetLicenseCodes_Shop_v2_LIST(err, 5000, "salt-1", "c", "sc", "si", LicensingUrl))
        Assert.Equal("", err)
        ' Creating a code answers with the text "True".
        Assert.Equal("True", KeyRequester.CreateLicenseCode_Shop_v2(err, 5000, "", "salt-1", "c", "sc", "si", "sa", "N", "I", 300, 2, Now, Nothing, False, "A", "B", "C", "D", LicensingUrl))
        Assert.Equal("", err)
        ' err is passed ByRef and keeps its value between calls. An address where nothing answers
        ' makes the list call set it.
        KeyRequester.GetLicenseCodes_Shop_v2_LIST(err, 5000, "salt-1", "c", "sc", "si", "http://127.0.0.1:9/")
        Assert.NotEqual("", err)
        ' The DataTable form, called without a URL, is expected to have OrderGUID and ProductGUID
        ' columns but no ShopInvoiceGUID. And evaluates all three checks.
        Dim dt As DataTable = KeyRequester.GetLicenseCodes_Shop_v2_DATATABLE(err, 2000, "salt-1", "c", "sc", "si")
        Assert.True(dt.Columns.Contains("OrderGUID") And dt.Columns.Contains("ProductGUID") And Not dt.Columns.Contains("ShopInvoiceGUID"))
    End Sub

    <Fact>
    Public Sub A_response_reads_back_only_with_its_salt()
        ' Reading the bytes back with the salt they were built with yields one row whose items are
        ' 5, True, "CODE" and False, in that order.
        Dim bytes As Byte() = KeyRequester.BuildResponse("salt-2", HelpersAutoprov.Enums.ServiceRequestType.CreateLicenseCode, True, "CODE", False)
        Dim err As String = ""
        Dim dt As DataTable = Data.DeserializeObject(err, bytes, "salt-2")
        Assert.Equal({5, True, "CODE", False}, dt.Rows(0).ItemArray)
        ' Reading them with another salt yields Nothing and sets err instead of throwing.
        Assert.Null(Data.DeserializeObject(err, bytes, "salt-3"))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub A_device_poll_is_decrypted_with_its_brand_salt()
        Dim guid As String = NewScheme("poll-" & Common.NewGUID(6), "a=1", "b=2")
        ' Registers brand-salt for this scheme's GUID in application state, and the assertions
        ' below expect Poll to use it.
        HttpContext.Current.Application("Application_BrandParamSalts") = New List(Of BrandParamSalt) From {New BrandParamSalt With {.SchemeGUID = guid, .SaltKey = "brand-salt"}}
        Try
            ' In lic, each "+" is replaced by a space, the way a raw query string would deliver
            ' it, and the assertions still expect the value to decrypt.
            Dim query As New Specialized.NameValueCollection From {
                {"lic", HelpersAutoprov.HelpersNinjaTools.EncryptString("12-34-0000", "brand-salt").Replace("+", " ")}, {"sch", guid},
                {"aid", HelpersAutoprov.HelpersNinjaTools.EncryptString("KEY-1", "brand-salt")}, {"lcid", "1031"}, {"sc", "1"}}
            Dim poll As New HelpersAutoprov.IncomingParams.Poll(query, "default-salt")
            ' "12-34-0000" is expected back as "12-34" in both LICID and LICID_Left. The key
            ' decrypts with the brand salt, and SaltKey reports that salt.
            Assert.Equal({"12-34", "12-34", "KEY-1", "brand-salt"}, {poll.LICID, poll.LICID_Left, poll.LicenseKey, poll.SaltKey})
            Assert.Equal(1031, poll.LCID)
            Assert.True(poll.SecureCrypt And Not poll.IsDemo)
            ' The scheme was made with two parameter texts, and the profile is expected to hold
            ' two AprParams.
            Assert.Equal(2, poll.Profile.AprParams.Count)

            ' In the second round, a scheme with no registered salt falls back to default-salt and
            ' text that is not digit groups gives an empty LICID. An lcid that is not a number
            ' gives 1033, and an unknown scheme leaves Profile.Scheme empty.
            query("sch") = "other"
            query("lic") = HelpersAutoprov.HelpersNinjaTools.EncryptString("not numeric", "default-salt")
            query("lcid") = "x"
            poll = New HelpersAutoprov.IncomingParams.Poll(query, "default-salt")
            Assert.Equal({"", "default-salt"}, {poll.LICID, poll.SaltKey})
            Assert.Equal(1033, poll.LCID)
            Assert.True(poll.Profile.Scheme.GUID = "")
        Finally
            ' Removes the entry so that no other test decrypts with brand-salt.
            HttpContext.Current.Application.Remove("Application_BrandParamSalts")
        End Try
    End Sub

    <Fact>
    Public Sub The_phone_status_renames_an_older_phone_id()
        ' Works on the same tables as KeysLicenseTests.
        Dim keys As New KeysLicense(30, "", "ninja_keys_license_codes", "ninja_keys_license_codes_phoneids", "ninja_keys_license_codes_params")
        Dim licensing As New KeysLicense.Autoprovisioning()
        Dim key As String = keys.GenerateLicenseKey(True, Now, False)
        licensing.SaveKeyJuggler("C", "a", key, 2, True, Now, Nothing, False)
        licensing.RegPhone(key, "55-66", "")
        Dim lic As String = "55-66-77", left As String = ""
        ' ParseLICID fills left through ByRef from lic, and both are then passed to
        ' GetPhoneStatus.
        HelpersAutoprov.LICID.ParseLICID(lic, left)
        ' The phone was registered as "55-66". A status check with "55-66-77" is expected to find
        ' it as Registered and to rename the stored id to "55-66-77".
        Assert.Equal(HelpersAutoprov.Enums.PhoneStatus.Registered, HelpersAutoprov.LICID.GetPhoneStatus(licensing.GetJugglerKey(key), lic, left))
        Assert.Equal("55-66-77", licensing.GetJugglerKey(key).PhoneIDs.Single().PhoneID)
        ' Ids the key does not know give NotSet, and so does a key of Nothing.
        Assert.Equal(HelpersAutoprov.Enums.PhoneStatus.NotSet, HelpersAutoprov.LICID.GetPhoneStatus(licensing.GetJugglerKey(key), "99", "98"))
        Assert.Equal(HelpersAutoprov.Enums.PhoneStatus.NotSet, HelpersAutoprov.LICID.GetPhoneStatus(Nothing, lic, left))
    End Sub
End Class
