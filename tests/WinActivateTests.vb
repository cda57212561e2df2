Imports Xunit

' Runs WinActivate as a user does, through stubs/run in a pseudo-terminal, and reads what it printed.
Public Class WinActivateTests
    ''' <summary>
    ''' Repository root, four directories above the test assembly's folder; stubs/run and the stub
    ''' directories are found from here.
    ''' </summary>
    Private Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' The licence state file the cscript stub reads and rewrites on every call.
    ''' </summary>
    Private Shared ReadOnly State As String = IO.Path.Combine(Root, "stubs/windows/system32/slmgr.txt")

    ' Types the keys and lines, then a key to leave, and returns the screen
    Private Shared Function Run(args As String, typed As String, Optional slmgrState As String = "") As String
        ' Reset before each run so no key, kms or status carries over between tests; an empty file
        ' makes /dli report Notification.
        IO.File.WriteAllText(State, slmgrState)
        ' script -qec runs stubs/run in a pseudo-terminal, discards the typescript to /dev/null
        ' and passes the screen to the redirected output.
        Dim start As New ProcessStartInfo("script", "-qec ""stubs/run " + args + """ /dev/null") With {
            .WorkingDirectory = Root, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        start.Environment("LANG") = "C.UTF-8"
        Using p As Process = Process.Start(start)
            ' The trailing "x" answers the final "press a key to leave" prompt.
            p.StandardInput.Write(typed + "x")
            p.StandardInput.Flush()
            ' A run stuck on a prompt is killed after 60 s, so the assertion below fails instead
            ' of hanging.
            If Not p.WaitForExit(60000) Then p.Kill(True)
            Dim screen As String = p.StandardOutput.ReadToEnd()
            Assert.Contains("Opération terminée - Pressez une touche pour sortir...", screen)
            Return screen
        End Using
    End Function

    <Fact>
    Public Sub AnyOtherKeyEndsWithNothingCheckedOrAsked()
        Dim screen As String = Run("", "N")
        Assert.Contains("(O/[N]) ?", screen)
        Assert.DoesNotContain("Test de la connectivité", screen)
        Assert.DoesNotContain("SCIPER", screen)
    End Sub

    <Fact>
    Public Sub RefusedAutomaticActivationHandsOnToManualProcedure()
        ' "12" is too short for a SCIPER, so the manual procedure stops at its first question.
        Dim screen As String = Run("", "O12" + vbLf)
        Assert.Contains("...OK : kms.campus.example répond!", screen)
        Assert.Contains("...OK : la machine est prête à être activée", screen)
        Assert.Contains("OUPS! : la machine ne peut être activée automatiquement!", screen)
        Assert.Contains("Erreur : le No SCIPER doit être un nombre à 6 chiffres", screen)
        ' Proves the stub persisted the /skms call.
        Assert.Contains("kms=kms.campus.example", IO.File.ReadAllText(State))
    End Sub

    <Fact>
    Public Sub ActivatedMachineStops()
        ' status=Licensed makes the stub's /dli print License Status: Licensed.
        Dim screen As String = Run("", "O", "status=Licensed")
        Assert.Contains("Erreur : la machine est déjà activée...", screen)
        Assert.DoesNotContain("SCIPER", screen)
    End Sub

    <Fact>
    Public Sub DebugModeGoesOnToManualProcedure()
        ' Debug mode carries on to the manual procedure although the machine reports Licensed.
        Dim screen As String = Run("", "D12" + vbLf, "status=Licensed")
        Assert.Contains("OUPS! : la machine ne peut être activée automatiquement!", screen)
        Assert.Contains("--- PROCEDURE D'ACTIVATION MANUELLE ---", screen)
    End Sub

    <Theory>
    <InlineData("HD-4821-7305", "déjà utilisé votre droit pour cette activation.")>
    <InlineData("HD-0000-0000", "pour info, ce PC a un Product ID = 00331-10000-00001-AA123")>
    Public Sub LicenceServerAnswers(authcode As String, expected As String)
        Dim screen As String = Run("-notest", "O123456" + vbLf + authcode + vbLf)
        Assert.Contains(expected, screen)
    End Sub

    <Fact>
    Public Sub XaeCodeAskedAgainThenRefused()
        Dim screen As String = Run("-xae", "O123456" + vbLf + "HD-4821-7305" + vbLf + "plop" + vbLf + "123456" + vbLf)
        Assert.DoesNotContain("LAN de l'MELBETRA", screen)
        ' Splitting on the prompt yields one more piece than it has occurrences, so 2 means "plop"
        ' was asked again once.
        Assert.Equal(2, screen.Split("Entrer le code XAE fourni par le Help Desk").Length - 1)
        Assert.Contains("*** Le code XAE est incorrect - fin de la procédure !", screen)
    End Sub
End Class
