' Makes a licence key, registers phones on it, checks and unregisters them, printing each result.
' Run: mono bin/Debug/net48/Example.exe ["<MariaDB connection string>"]
Module Example
    Sub Main(ByVal args As String())
        ' Set before anything else, so the calls below use the chosen database. The first
        ' command-line argument, when given, replaces the built-in local connection.
        HelpersObnorelPublic.SQL2.ConnectionString = If(args.Length > 0, args(0), "Server=127.0.0.1;Port=3306;Database=security;User ID=security;Password=security")

        Dim keys As New AutoprovLibs.v1.KeysLicense(30, "", "", "", "")
        Dim autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
        Dim licenseKey As String = keys.GenerateLicenseKey(True, Today, False)
        Console.WriteLine("GenerateLicenseKey: " & licenseKey)
        ' Saved with two licences, as its label says, so the loop's three phones are one more than
        ' the licence count.
        Console.WriteLine("SaveKeyJuggler (2 licences): " & autoprov.SaveKeyJuggler("", "", "", "", "7107-1000", "INV-1", "scheme-example", 1, licenseKey, 2, 1, True, Today, Nothing, False, "Ada", "Lovelace", "Example Ltd", ""))

        For Each phone As String In {"PHONE-A", "PHONE-B", "PHONE-C"}
            Dim status = autoprov.CheckRegisterPhone("1000", licenseKey, phone, "", "", False)
            Console.WriteLine("CheckRegisterPhone " & phone & ": " & status.ToString)
            ' Only a new registration goes on to RegPhone. Any other status, such as the answer
            ' for a phone beyond the count, is only printed.
            If status = HelpersAutoprov.Enums.ResponseStatus.Phone_new_registeration_succeeded Then
                Console.WriteLine("RegPhone " & phone & ": " & autoprov.RegPhone(autoprov.GetJugglerKey(licenseKey, phone, "", ""), phone))
            End If
        Next

        Dim key = autoprov.GetJugglerKey(licenseKey, "scheme-example", "")
        Console.WriteLine("GetJugglerKey: " & key.PhoneIDs.Count & " phones, " & key.LicenseCounter & " licences, active " & key.IsActive)
        Console.WriteLine("GetActivationKeyString PHONE-A: " & autoprov.GetActivationKeyString("7107-1000", "PHONE-A", "", ""))
        ' Run twice so that the second answer shows what comes back for a phone that is no longer
        ' registered.
        Console.WriteLine("UnregisterPhone PHONE-A: " & autoprov.UnregisterPhone(licenseKey, "PHONE-A", "", "").ToString)
        Console.WriteLine("UnregisterPhone PHONE-A again: " & autoprov.UnregisterPhone(licenseKey, "PHONE-A", "", "").ToString)
        ' PHONE-C is checked again after PHONE-A is unregistered, to show whether the freed
        ' licence changes its status.
        Console.WriteLine("CheckRegisterPhone PHONE-C: " & autoprov.CheckRegisterPhone("1000", licenseKey, "PHONE-C", "", "", False).ToString)
    End Sub
End Module
