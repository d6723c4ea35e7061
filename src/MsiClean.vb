''' <summary>
''' Removes Windows Installer's machine-wide registry entries for every product listed under one
''' upgrade code, logging each step. MsiCleanByUpgradeCode packs the given GUID with PackGuid to
''' find the upgrade-code key, unpacks each product listed there with the same function, deletes
''' that product's keys, and deletes the upgrade-code key last.
''' </summary>
Module MsiClean

    ' The Wave data folder, under the machine-wide application data folder
    Public ReadOnly dataDirWave As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Wave"

    Public Sub LogIt(ByVal text As String)
        ' Writes nothing unless logging is on, and creates the log's folder first because
        ' AppendAllText does not create missing directories.
        If Not MainApp.waveLog Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(MainApp.logFilePath))
        File.AppendAllText(MainApp.logFilePath, text & vbCrLf)
    End Sub

    ' Removes Windows Installer's per-machine registration of every product of the upgrade code
    Public Sub MsiCleanByUpgradeCode(ByVal upgradeCode As String)
        Const installerKey As String = "SOFTWARE\Classes\Installer\"
        ' Formatting as N gives 32 hex digits from any accepted GUID form, and a malformed code
        ' throws FormatException here; {12345678-90AB-CDEF-1234-567890ABCDEF} packs to
        ' 87654321BA09FEDC2143658709BADCFE.
        Dim upgradeCodeKey As String = installerKey & "UpgradeCodes\" & PackGuid(New Guid(upgradeCode).ToString("N"))
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(upgradeCodeKey)
        If key Is Nothing Then
            LogIt("Nothing registered for upgrade code " & upgradeCode)
            Return
        End If

        ' The value names are the packed product codes; with none, only the upgrade key is
        ' removed.
        For Each packedCode As String In key.GetValueNames()
            ' Packing undoes itself, so 76543210BA98FEDC1032547698BADCFE becomes
            ' {01234567-89AB-CDEF-0123-456789ABCDEF}.
            Dim productCode As String = New Guid(PackGuid(packedCode)).ToString("B").ToUpper()
            For Each productKey As String In {installerKey & "Products\" & packedCode, installerKey & "Features\" & packedCode,
                    "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\" & packedCode,
                    "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & productCode}
                ' False makes keys that are already gone be skipped instead of throwing.
                Registry.LocalMachine.DeleteSubKeyTree(productKey, False)
            Next
            LogIt("Cleaned product " & productCode)
        Next
        key.Close()
        Registry.LocalMachine.DeleteSubKeyTree(upgradeCodeKey)
    End Sub

    ' Packs 32 hex digits the way Windows Installer keeps GUIDs, and a packed code back
    Private Function PackGuid(ByVal digits As String) As String
        ' Reverses the 8, 4 and 4 digit groups, then swaps each digit pair of the last 16.
        Dim packed As String = StrReverse(digits.Substring(0, 8)) & StrReverse(digits.Substring(8, 4)) & StrReverse(digits.Substring(12, 4))
        For i As Integer = 16 To 30 Step 2
            packed &= digits(i + 1) & digits(i)
        Next
        Return packed.ToUpper()
    End Function

End Module
