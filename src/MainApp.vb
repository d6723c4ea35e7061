
''' <summary>
''' Console entry point that passes an upgrade code, taken from the first argument, to
''' MsiCleanByUpgradeCode and logs any exception from it instead of letting it end the run. A second
''' argument containing "S" in any case sets silent mode, which only suppresses the closing message
''' box.
''' </summary>
Public Class MainApp

    Public Shared waveLog As Boolean = True
    Public Shared logFilePath As String = dataDirWave & "\msi_clean\msi_clean.log"
        Public Shared silentRun As Boolean = False


    Overloads Shared Sub Main(ByVal args() As String)

        ' Log start of program
        LogIt(vbCrLf & "*** Logging starts ***")

        ' Check for upgrade code argument on command tail
        Dim paramNeeded As String = "No argumemnt on command line"
        Dim paramEnd As String = "End of program"
        Dim paramSilent As String = "Silent run mode selected"

        If args.Length > 0 Then
            ' Get the upgrade code
            Dim upgradeCode As String = args(0)

            Try
                MsiCleanByUpgradeCode(upgradeCode)
            Catch exc As Exception
                LogIt(exc.ToString)

            End Try
        Else
            LogIt(paramNeeded)
        End If

        If args.Length > 1 Then
            ' For example "/s" becomes "/S", and InStr returns 2, which is nonzero and counts as
            ' True.
            If InStr(UCase(args(1)), "S") Then
                silentRun = True
                LogIt(paramSilent)
            End If

        End If

        LogIt(paramEnd + vbCrLf + "----------" + vbCrLf)

        ' Silent mode is set after the clean has already run.
        If silentRun = False Then MsgBox(paramEnd)

    End Sub

End Class
