''' <summary>
''' Runs MainApp.Main against a throwaway registry and log file, then checks the registry and the
''' logged text. Register plants the keys the cleanup deletes, and Run points MainApp at the
''' per-instance log and returns everything logged so far. MainApp.silentRun is shared and outlives
''' each test, so tests set it themselves.
''' </summary>
Public Class MainAppTests

    ' Each test logs to a new folder; all share a registry store of their own, never the machine's
    Private ReadOnly log As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "msi_clean.log")

    Shared Sub New()
        ' Set in the shared constructor so the store is chosen before any test opens a registry
        ' key.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
    End Sub

    Private Function Run(ParamArray args() As String) As String
        MainApp.logFilePath = log
        MainApp.Main(args)
        ' Returns the whole file, so a second Run in one test also sees the first run's lines.
        Return File.ReadAllText(log)
    End Function

    ' Registers a product under an upgrade code; returns its keys below SOFTWARE, each given a subkey
    Private Shared Function Register(upgrade As String, packed As String, product As String) As String()
        Dim keys = {"Classes\Installer\UpgradeCodes\" & upgrade, "Classes\Installer\Products\" & packed, "Classes\Installer\Features\" & packed,
            "Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\" & packed, "Microsoft\Windows\CurrentVersion\Uninstall\" & product}
        For Each key In keys
            ' The InstallProperties subkey leaves each key non-empty, so only a tree delete
            ' removes it.
            Registry.LocalMachine.CreateSubKey("SOFTWARE\" & key & "\InstallProperties")
        Next
        ' Lists the product as a value name of the upgrade key, which is what the cleanup
        ' enumerates.
        Registry.LocalMachine.OpenSubKey("SOFTWARE\" & keys(0), True).SetValue(packed, "")
        Return keys
    End Function

    <Fact>
    Sub CleansEveryProductOfTheUpgradeCodeAndNoOther()
        ' Both products sit under the packed form of the GUID passed to Run below, and the
        ' returned arrays include that upgrade key itself.
        Dim cleaned = Register("87654321BA09FEDC2143658709BADCFE", "76543210BA98FEDC1032547698BADCFE", "{01234567-89AB-CDEF-0123-456789ABCDEF}").
            Concat(Register("87654321BA09FEDC2143658709BADCFE", "89ABCDEF45670123EFCDAB8967452301", "{FEDCBA98-7654-3210-FEDC-BA9876543210}"))
        Dim kept = Register("FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF", "33221100554477668899AABBCCDDEEFF", "{00112233-4455-6677-8899-AABBCCDDEEFF}")
        Dim text = Run("{12345678-90AB-CDEF-1234-567890ABCDEF}", "/s")
        Assert.All(cleaned, Sub(key) Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\" & key)))
        Assert.All(kept, Sub(key) Assert.NotNull(Registry.LocalMachine.OpenSubKey("SOFTWARE\" & key)))
        Assert.Contains("{01234567-89AB-CDEF-0123-456789ABCDEF}", text)
        Assert.Contains("{FEDCBA98-7654-3210-FEDC-BA9876543210}", text)
        ' The first run deleted the upgrade key, so a repeat finds nothing.
        Assert.Contains("Nothing registered for upgrade code", Run("{12345678-90AB-CDEF-1234-567890ABCDEF}", "/s"))
    End Sub

    <Fact>
    Sub NoArgumentIsLoggedAndEveryRunAppends()
        MainApp.silentRun = True
        Run()
        Dim text = Run()
        ' Three pieces means the block appears exactly twice, once for each appended run.
        Assert.Equal(3, Split(text, "*** Logging starts ***" & vbCrLf & "No argumemnt on command line" & vbCrLf & "End of program").Length)
    End Sub

    <Fact>
    Sub SecondArgumentWithAnSMakesTheRunSilentAndAFailureIsLogged()
        ' Cleared first so the assertion below shows that the second argument set it.
        MainApp.silentRun = False
        Dim text = Run("not-a-guid", "-silent")
        Assert.True(MainApp.silentRun)
        Assert.Contains("Silent run mode selected", text)
        ' The malformed GUID throws, and the test expects the exception to be logged and the run
        ' to reach its end.
        Assert.Contains("System.FormatException", text)
        Assert.Contains("End of program", text)
    End Sub

End Class
