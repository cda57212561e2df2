Imports Microsoft.Win32
Imports System.Net
Imports System.Web

Module Module1
    ''' <summary>
    ''' Becomes True only when the user answers 'D' at the confirmation prompt in Go; it then skips
    ''' the check for whether Windows is already activated and simulates the failure of automatic
    ''' activation, so the manual path can be reached without running /skms or /ato.
    ''' </summary>
    Dim dbgmode As Boolean = False
    ''' <summary>
    ''' Set only by Main from a -XAE or /XAE argument. Go reads it to hide the LAN notice, to skip
    ''' the connectivity and automatic-activation steps, and to require the extra numeric code.
    ''' </summary>
    Dim xae As Boolean = False 'variable globale

    'Lance la commande slmgr.vbs avec les paramètres passés en argument
    Public Function slmgr(ByVal options As String) As String
        ' Runs slmgr.vbs through cscript from %SystemRoot%\system32 and returns everything the
        ' script printed, so callers can search the text for messages or error codes.
        Dim myProcess As New Process
        ' redirige la sortie standard (StandardOutput) pis l'isole dans la zone mémoire associée à l'application
        ' et retourne toute l'information sous forme de chaîne de caractères...
        Dim result As String
        Dim sr As String
        sr = Environment.GetEnvironmentVariable("SystemRoot") + "\system32"
        myProcess.StartInfo.WorkingDirectory = sr
        myProcess.StartInfo.FileName = sr + "\cscript.exe"
        ' The options are appended after a single space, so a caller passes the whole switch
        ' string, for example "/ipk " followed by the key.
        myProcess.StartInfo.Arguments = sr + "\slmgr.vbs " + options
        myProcess.StartInfo.CreateNoWindow = False
        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.RedirectStandardOutput = True
        myProcess.Start()
        ' The output is read to the end before WaitForExit. Waiting first could block if the child
        ' fills the redirected output buffer.
        result = myProcess.StandardOutput.ReadToEnd
        myProcess.WaitForExit()
        myProcess.Dispose()
        Return result
    End Function

    ' obtient un code clé windows à partir de l'interface du serveur de licences
    Public Function GetKey(ByVal sciper As String, ByVal auth As String, ByVal pid As String) As String
        Dim wc As New WebClient
        Dim strReponse As String
        Dim R As Byte()
        Dim URL As String
        ' Each value is URL-encoded on its own, so characters such as & or spaces cannot break the
        ' query string.
        sciper = HttpUtility.UrlEncode(sciper)
        auth = HttpUtility.UrlEncode(auth)
        pid = HttpUtility.UrlEncode(pid)
        URL = "http://activation.campus.example/winvalidate/?SCIPER=" + sciper + "&AUTH=" + auth + "&PID=" + pid
        R = wc.DownloadData(URL)
        ' The reply is decoded as ASCII, so any non-ASCII byte becomes '?'. If that lands in the
        ' key, the character check in Go then rejects the key.
        strReponse = System.Text.Encoding.ASCII.GetString(R)
        GetKey = strReponse

        Return GetKey
    End Function

    'Présente l'entête de console
    Sub ConsoleHeader()
        Console.Clear()
        Console.WriteLine("PROGRAMME D'ACTIVATION MANUELLE DE MS WINDOWS")
        Console.WriteLine("=============================================")
        Console.WriteLine()
    End Sub

    'Activation de Windows
    Public Sub Go(Optional ByVal notest As Boolean = False)
        Dim s As String, i As Integer
        Dim authcode As String
        Dim pid As String
        Dim result As String
        Dim sciper As String
        Dim strStatus As String
        Dim KEY_CRYPTED As String
        Dim rk As RegistryKey
        Dim code_nombre As Long

        ConsoleHeader()
        Console.WriteLine("ATTENTION !!! Ce programme ne peut être utilisé hors de l'MELBETRA !")
        Console.WriteLine("-------------")
        Console.WriteLine()
        Console.WriteLine("Avant de continuer, assurez-vous :")
        Console.WriteLine("  - d'avoir un code d'autorisation fourni par le Help Desk")
        Console.WriteLine("    (tel. 1234) pour cette machine")
        Console.WriteLine("    (celui-ci ne peut être utilisé qu'une seule fois !!!)")
        ' The LAN requirement is shown only in normal mode, because XAE mode never pings the
        ' server.
        If Not xae Then
            Console.WriteLine("  - que cet ordinateur soit connecté au LAN de l'MELBETRA avec une adresse")
            Console.WriteLine("    IPV4 valide : 203.0.113.xxx ou 203.0.113.yyy")
        End If
        Console.WriteLine()
        Console.WriteLine("Désirez-vous continuer ? (O/[N]) ?")
        ' Only 'O' or 'D', in either case, continues. Any other key, including Enter, ends the
        ' procedure, which makes No the default.
        Select Case UCase(Console.ReadKey.KeyChar)
            Case "O"c
            Case "D"c
                dbgmode = True
            Case Else
                Exit Sub
        End Select

        ConsoleHeader()

        ' Either flag skips the whole block, so the ping, the status check and the automatic KMS
        ' attempt run only when neither -XAE nor -NOTEST was given.
        If Not xae And Not notest Then
            Console.WriteLine("Test de la connectivité vers le serveur de licences...")
            If My.Computer.Network.Ping("kms.campus.example", 1000) Then
                Console.WriteLine("...OK : kms.campus.example répond!")
            Else
                Console.WriteLine("Erreur : impossible de se connecter à kms.campus.example!")
                Console.WriteLine("Vérifiez votre connectivité réseau... (LAN MELBETRA ?)")
                Exit Sub
            End If
            Console.WriteLine()

            Console.WriteLine("Vérification du statut actuel de cette version de Windows...")
            ' VB's Or does not short-circuit, so slmgr /dli still runs in debug mode even though
            ' its result is then ignored.
            If dbgmode Or InStr(slmgr("/dli"), "slmgr.vbs /ato", CompareMethod.Text) > 0 Then
                Console.WriteLine("...OK : la machine est prête à être activée")
            Else
                Console.WriteLine("Erreur : la machine est déjà activée...")
                Exit Sub
            End If
            Console.WriteLine()
            Console.WriteLine("Tentative d'activation automatique...")
            If dbgmode Then
                result = "0xC004F035"
            Else
                result = slmgr("/skms kms.campus.example")
                result = slmgr("/ato")
            End If
            ' Only this specific error code falls through to the manual procedure. Any other
            ' result, success or a different error, is shown to the user and Go ends.
            If InStr(result, "0xC004F035", CompareMethod.Text) > 0 Then
                Console.WriteLine("OUPS! : la machine ne peut être activée automatiquement!")
            Else
                Console.WriteLine("Résultat de la procédure d'activation :")
                Console.WriteLine(result)
                Console.WriteLine("Si l'activation n'est pas correcte, transmettre au help desk")
                Console.WriteLine("le code d'erreur (0xnnnnnnn) affiché !")
                Exit Sub
            End If
            Console.WriteLine()
        End If

        Console.WriteLine("--- PROCEDURE D'ACTIVATION MANUELLE ---")
        Console.WriteLine("Entrez votre No SCIPER (code à 6 chiffres sur votre carte CAMIPRO) :")
        sciper = Trim(Console.ReadLine)
        If Not IsNumeric(sciper) Or Len(sciper) <> 6 Then
            Console.WriteLine("Erreur : le No SCIPER doit être un nombre à 6 chiffres")
            Exit Sub
        End If

        Console.WriteLine()
        Console.WriteLine("Entrez le code d'autorisation fourni par le Help Desk : ")
        authcode = Console.ReadLine()
        Console.WriteLine()

        If xae Then
            code_nombre = 0
            s = "plop"
            ' s starts with a non-numeric value so the prompt is shown at least once. It repeats
            ' until the input parses as a number.
            While (Not IsNumeric(s))
                Console.WriteLine("Entrer le code XAE fourni par le Help Desk : ")
                s = Console.ReadLine
                Console.WriteLine()
            End While
            code_nombre = CLng(s)

            ' The XAE code must be at least 100000 and a multiple of 7. For example, 100002 (7 ×
            ' 14286) passes, while 100000 fails.
            If code_nombre < 100000 Or (code_nombre Mod 7) <> 0 Then
                Console.WriteLine("*** Le code XAE est incorrect - fin de la procédure !")
                Exit Sub
            End If
        End If

        ' The key is opened read-only, only to read ProductId, which is sent to the server
        ' alongside the SCIPER and the authorization code.
        rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows NT\\CurrentVersion", False)
        pid = CStr(rk.GetValue("ProductId"))
        rk.Close()
        result = GetKey(sciper, authcode, pid)
        result = Trim(result)
        ' The first 8 characters of the trimmed reply, in upper case, are the status. Only the two
        ' prefixes tested below stop the procedure; any other prefix is treated as success.
        strStatus = UCase(Left(result, 8))
        If strStatus = "STAT=UNK" Then
            Console.WriteLine("Demande incorrecte, paramètres non valides !")
            Console.WriteLine("Vérifiez les paramètres :")
            Console.WriteLine("  - Votre No Sciper")
            Console.WriteLine("  - Le code d'autorisation (demandé au Help Desk)")
            Console.WriteLine("  - Le PC que vous activez est bien celui pour lequel")
            Console.WriteLine("    vous avez demandé l'autorisation ?")
            Console.WriteLine("    pour info, ce PC a un Product ID = " + pid)
            Console.WriteLine("Puis relancez ce programme...")
            Exit Sub
        ElseIf strStatus = "STAT=EMP" Then
            Console.WriteLine("Les paramètres de votre demande sont corrects, mais vous avez")
            Console.WriteLine("déjà utilisé votre droit pour cette activation.")
            Console.WriteLine("Demandez une nouvelle validation au Help Desk...")
            Exit Sub
        End If

        ' The 8-character status prefix is dropped, leaving the encoded key.
        result = Mid(result, 9)

        KEY_CRYPTED = ""
        ' The payload is accepted only if it is exactly 50 characters long; otherwise the key
        ' stays empty. Only the odd positions (1, 3, …, 49) are kept, which gives 25 characters,
        ' and a dash follows positions 10, 20, 30 and 40. The result is five groups of five, 29
        ' characters in all.
        If Len(result) = 5 * 10 Then
            For i = 1 To 5 * 10
                If i Mod 2 = 1 Then
                    KEY_CRYPTED = KEY_CRYPTED + Mid(result, i, 1)
                End If
                If i Mod 10 = 0 And i < 5 * 10 Then
                    KEY_CRYPTED = KEY_CRYPTED + "-"
                End If
            Next
        End If
        For Each c As Char In KEY_CRYPTED
            ' Any character that is not a dash, letter or digit empties the whole key, so garbled
            ' replies never pass partially.
            If c <> "-"c And Not Char.IsLetterOrDigit(c) Then
                KEY_CRYPTED = ""
                Exit For
            End If
        Next

        ' This authorization code only prints the decoded key and does not touch the licensing
        ' service.
        If UCase(authcode) = "MELBETRA-TEST-TEST" Then
            Console.WriteLine("TEST : The key is """ + KEY_CRYPTED + """")
        Else
            Console.WriteLine("Préparation du service de licence...")
            ' The key is installed before /ato. /cpky, which clears the product key from the
            ' registry, runs only after activation has been attempted.
            slmgr("/ipk " + KEY_CRYPTED)
            Console.WriteLine("...OK")
            Console.WriteLine()
            Console.WriteLine("Activation de Windows (chez Microsoft)...")
            Console.WriteLine("(cette opération peut prendre plusieurs minutes)")
            result = slmgr("/ato")
            slmgr("/cpky")
            Console.WriteLine("... Windows devrait être activé maintenant :")
            Console.WriteLine(result)
            Console.WriteLine("Si l'activation n'est pas correcte, transmettre au help desk")
            Console.WriteLine("le code d'erreur (0xnnnnnnn) affiché !")
        End If

    End Sub

    Sub Main(ByVal cmdArgs() As String)
        Dim notest As Boolean = False
        For Each a As String In cmdArgs
            ' The flags are OR-ed across all arguments, so any matching argument sets them,
            ' case-insensitively, with either a dash or a slash prefix.
            notest = notest Or UCase(a) = "-NOTEST" Or UCase(a) = "/NOTEST"
            xae = xae Or UCase(a) = "-XAE" Or UCase(a) = "/XAE"
        Next
        Go(notest)

        Console.WriteLine()
        ' This closing banner and key wait run however Go ended, including every early Exit Sub,
        ' so the console stays open for the user to read the messages.
        Console.WriteLine(StrDup(80, "-"))
        Console.WriteLine("Opération terminée - Pressez une touche pour sortir...")
        Console.ReadKey()
    End Sub

End Module
