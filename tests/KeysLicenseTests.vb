Imports AutoprovLibs.v1
Imports AutoprovLibs.v1.KeysLicense
Imports HelpersAutoprov.Enums

' Phone licence keys (v1/KeysLicense.vb) on the database.
Public Class KeysLicenseTests
    ''' <summary>
    ''' Uses the same table names as the KeysLicense built in LibraryTests, so both test classes
    ''' read and write the same key, phone and parameter tables. This instance generates keys and
    ''' writes phone rows directly, while licensing runs the register and lookup calls under test.
    ''' </summary>
    Private ReadOnly keys As New KeysLicense(30, "", "ninja_keys_license_codes", "ninja_keys_license_codes_phoneids", "ninja_keys_license_codes_params")
    Private ReadOnly licensing As New Autoprovisioning()

    ''' <summary>
    ''' xUnit creates a new instance of the class for each Fact, so Start runs before every test
    ''' here.
    ''' </summary>
    Public Sub New()
        Start()
    End Sub

    ''' <summary>
    ''' Saves a freshly generated key for customer "C-1" and fails the calling test at once if the
    ''' save is refused. When validUntil is left out it is the default Date, and the first test
    ''' registers such a key without it counting as expired.
    ''' </summary>
    Private Function NewKey(counter As Integer, Optional active As Boolean = True, Optional validUntil As Date = Nothing) As String
        Dim key As String = keys.GenerateLicenseKey(True, Now, False)
        Assert.True(licensing.SaveKeyJuggler("C-1", "article", key, counter, active, Now, validUntil, False))
        Return key
    End Function

    <Fact>
    Public Sub A_saved_key_registers_a_phone_and_knows_it_afterwards()
        Dim key As String = NewKey(2)
        ' The first check of an unknown phone reports a new registration. Once RegPhone has
        ' recorded the phone, the same check reports it as already registered, and GetLicenseKey
        ' finds the key from customer and phone.
        Assert.Equal(ResponseStatus.Phone_new_registeration_succeeded, licensing.CheckRegisterPhone("C-1", key, "phone-1", False))
        Assert.True(licensing.RegPhone(key, "phone-1", ""))
        Assert.Equal(ResponseStatus.Phone_already_registered, licensing.CheckRegisterPhone("C-1", key, "phone-1", False))
        Assert.Equal(key, licensing.GetLicenseKey("C-1", "phone-1"))
    End Sub

    <Fact>
    Public Sub A_key_is_formed_from_its_kind_trial_and_date()
        ' The first eight characters follow from the trial flag, the date and the last flag, and
        ' the rest is twelve letters or digits. The second call changes all three inputs, and the
        ' expected prefix changes with them.
        Assert.Matches("^AA124B05[A-Za-z0-9]{12}$", keys.GenerateLicenseKey(True, #11/5/2024#, False))
        Assert.Matches("^BA024A01[A-Za-z0-9]{12}$", keys.GenerateLicenseKey(False, #10/1/2024#, True))
    End Sub

    <Fact>
    Public Sub CheckRegisterPhone_refuses_inactive_expired_foreign_full_and_banned()
        Assert.Equal(ResponseStatus.License_is_not_active, licensing.CheckRegisterPhone("C-1", NewKey(2, False), "p", False))
        ' A key that does not exist gets the same answer as an inactive one.
        Assert.Equal(ResponseStatus.License_is_not_active, licensing.CheckRegisterPhone("C-1", "no-such-key", "p", False))
        ' A validUntil one day in the past makes the key expired.
        Assert.Equal(ResponseStatus.License_is_expired, licensing.CheckRegisterPhone("C-1", NewKey(2, True, Now.AddDays(-1)), "p", False))
        Dim key As String = NewKey(1)
        ' The key was saved for "C-1", so "C-2" is refused, while "7107-C-1", which ends in the
        ' saved number, is accepted.
        Assert.Equal(ResponseStatus.Customer_does_not_match, licensing.CheckRegisterPhone("C-2", key, "p", False))
        Assert.Equal(ResponseStatus.Phone_new_registeration_succeeded, licensing.CheckRegisterPhone("7107-C-1", key, "p", False))
        licensing.RegPhone(key, "p", "")
        ' With a counter of 1 and "p" registered, there is no slot left for "q".
        Assert.Equal(ResponseStatus.Max_number_of_licenses_reached, licensing.CheckRegisterPhone("C-1", key, "q", False))
        ' Passing True as the last argument lets "q" in despite the full key, and the result is
        ' reported as a reregistration.
        Assert.Equal(ResponseStatus.Phone_reregisteration_succeeded, licensing.CheckRegisterPhone("C-1", key, "q", True))
        ' A row written straight into the phone table with status Banned, under a fresh
        ' 32-character GUID, is enough to make that phone refused.
        keys.SaveKeyJugglerPhoneIds(Common.NewGUID(32), key, "banned", PhoneStatus.Banned, Now)
        Assert.Equal(ResponseStatus.Phone_banned, licensing.CheckRegisterPhone("C-1", key, "banned", False))
    End Sub

    <Fact>
    Public Sub Unregistering_frees_the_slot_for_reregistration()
        Dim key As String = NewKey(1)
        licensing.RegPhone(key, "p", "")
        ' With one slot, the first unregistering of "p" succeeds, the second reports it already
        ' deregistered, and a phone the key never had gives not found.
        Assert.Equal(ResponseStatus.Phone_deregisteration_succeeded, licensing.UnregisterPhone(key, "p", ""))
        Assert.Equal(ResponseStatus.Phone_already_deregistered, licensing.UnregisterPhone(key, "p", ""))
        Assert.Equal(ResponseStatus.Phone_license_combination_not_found, licensing.UnregisterPhone(key, "other", ""))
        ' The freed slot lets "p" back in, reported as a reregistration rather than a new one.
        Assert.Equal(ResponseStatus.Phone_reregisteration_succeeded, licensing.CheckRegisterPhone("C-1", key, "p", False))
        ' Force-adding succeeds for a phone the key never had, and it leaves a row for that phone
        ' with status Unregistered.
        Assert.Equal(ResponseStatus.Phone_deregisteration_succeeded, licensing.UnregisterPhoneForceAdd(key, "forced"))
        Assert.Equal(PhoneStatus.Unregistered, licensing.GetJugglerKey(key).PhoneIDs.Find(Function(x) x.PhoneID = "forced").PhoneStatus)
        ' An inactive key is refused even when the call only unregisters.
        Assert.Equal(ResponseStatus.License_is_not_active, licensing.UnregisterPhone(NewKey(1, False), "p", ""))
    End Sub

    <Fact>
    Public Sub RegPhone_renames_the_older_phone_id_and_test_phones_are_unregistered()
        Dim key As String = NewKey(3)
        licensing.RegPhone(key, "12-34", "")
        licensing.RegPhone(key, "77", "")
        ' Passing the old id "12-34" as the last argument makes RegPhone replace that phone's id
        ' with "12-34-56" instead of adding a third phone.
        Assert.True(licensing.RegPhone(key, "12-34-56", "12-34"))
        Dim phones = licensing.GetJugglerKey(key).PhoneIDs
        ' OrderBy makes the comparison independent of the order in which PhoneIDs comes back.
        Assert.Equal({"12-34-56", "77"}, phones.Select(Function(x) x.PhoneID).OrderBy(Function(x) x))
        ' After UnregisterTestPhones, every phone of the key is expected to be Unregistered,
        ' including the renamed one.
        Assert.True(keys.UnregisterTestPhones(key))
        Assert.All(licensing.GetJugglerKey(key).PhoneIDs, Sub(x) Assert.Equal(PhoneStatus.Unregistered, x.PhoneStatus))
    End Sub

    <Fact>
    Public Sub GetJugglerKey_keeps_the_newest_row_of_a_phone_and_deletes_the_others()
        Dim key As String = NewKey(2)
        ' Two rows for the same phone, each with its own GUID: the older one is Unregistered and
        ' the newer one is Registered.
        keys.SaveKeyJugglerPhoneIds(Common.NewGUID(32), key, "dup", PhoneStatus.Unregistered, Now.AddDays(-2))
        keys.SaveKeyJugglerPhoneIds(Common.NewGUID(32), key, "dup", PhoneStatus.Registered, Now.AddDays(-1))
        Dim jk = licensing.GetJugglerKey(key)
        ' GetJugglerKey keeps only the newer row's status, and the count query below shows that
        ' the older row has been removed from the table.
        Assert.Equal(PhoneStatus.Registered, jk.PhoneIDs.Single().PhoneStatus)
        Assert.Equal(1, SQL2.SELECT_COUNT_FROM_TABLE("ninja_keys_license_codes_phoneids", String.Format("LicenseKey='{0}'", key)))
    End Sub

    <Fact>
    Public Sub The_shop_key_is_found_by_its_order_and_scheme()
        Dim key As String = keys.GenerateLicenseKey(False, Now, False)
        ' A random eight-character shop id keeps rows from earlier runs from matching the lookups
        ' below.
        Dim shop As String = Common.NewGUID(8)
        Assert.True(licensing.SaveKeyJuggler("cust", shop, "inv", "art", "N-1", "I-1", "scheme-a", 3, key, 2, 2.0, True, Now, Nothing, False, "Ann", "Lee", "Co", "N-2"))
        ' The key is found from the six values it was saved with, and changing only the last of
        ' them gives "" rather than Nothing.
        Assert.Equal(key, licensing.GetExistingLicenseKey("cust", shop, "inv", "art", "N-1", "I-1"))
        Assert.Equal("", licensing.GetExistingLicenseKey("cust", shop, "inv", "art", "N-1", "I-2"))
        Dim jk = licensing.GetJugglerKey(key, "scheme-a", "")
        ' The key was saved for scheme-a, so it is found under that scheme, with a licence counter
        ' of 4.
        Assert.Equal(4, jk.LicenseCounter)
        ' Looking under scheme-b alone gives an empty LicenseKey, but naming scheme-a as the third
        ' argument finds the key again.
        Assert.Equal("", licensing.GetJugglerKey(key, "scheme-b", "").LicenseKey)
        Assert.Equal(key, licensing.GetJugglerKey(key, "scheme-b", "scheme-a").LicenseKey)
        Dim other As String = keys.GenerateLicenseKey(True, Now, True)
        ' SetJugglerKey with True as its last argument is expected to mark the key as a test key.
        Assert.True(licensing.SetJugglerKey("N-1", "art", other, 5, True, Now, Now.AddDays(30), True))
        Assert.True(licensing.GetJugglerKey(other).IsTestKey)
    End Sub

    <Fact>
    Public Sub The_factor_falls_with_the_number_of_licences()
        ' Worked values with the flag False: 0 and 2 licences give 2, 5 gives 1.5, 10 gives 1.35,
        ' 20 gives 1.2 and 21 gives 1.1. With the flag True, 2 licences give 1.0.
        Assert.Equal({2, 2, 1.5, 1.35, 1.2, 1.1, 1.0}, {KeysLicense.GetFactor(False, 0), KeysLicense.GetFactor(False, 2), KeysLicense.GetFactor(False, 5),
                     KeysLicense.GetFactor(False, 10), KeysLicense.GetFactor(False, 20), KeysLicense.GetFactor(False, 21), KeysLicense.GetFactor(True, 2)})
        ' A first number that is the second with spaces around it and "7107-" in front matches. A
        ' second number one digit longer than the first does not.
        Assert.True(licensing.CustomerNumberMatches(" 7107-12345 ", "12345"))
        Assert.False(licensing.CustomerNumberMatches("12345", "123456"))
    End Sub
End Class
