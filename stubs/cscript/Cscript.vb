' Stand-in for Windows' licensing tool, cscript.exe running slmgr.vbs, which this machine lacks.
' It keeps one machine's licence state in slmgr.txt, in its working directory system32
' (status, key, kms: a name=value line each). It never activates: no licence server answers here.
Module Cscript
    Sub Main(ByVal args() As String)
        ' args(0) is the script's path, the options follow
        Dim file As String = "slmgr.txt"
        Dim state As New Dictionary(Of String, String)
        If IO.File.Exists(file) Then
            For Each line As String In IO.File.ReadAllLines(file)
                Dim p As Integer = line.IndexOf("="c)
                If p > 0 Then state(line.Substring(0, p)) = line.Substring(p + 1)
            Next
        End If
        Dim key As String = If(state.ContainsKey("key"), state("key"), "")
        Dim value As String = If(args.Length > 2, args(2), "")

        Select Case If(args.Length > 1, args(1).ToLower(), "")
            Case "/dli"
                Console.WriteLine("Name: Windows(R), Professional edition")
                If key <> "" Then Console.WriteLine("Partial Product Key: " + key.Substring(key.Length - 5))
                If state.ContainsKey("status") AndAlso state("status") = "Licensed" Then
                    Console.WriteLine("License Status: Licensed")
                Else
                    Console.WriteLine("License Status: Notification")
                    Console.WriteLine("Run slmgr.vbs /ato to activate this copy of Windows.")
                End If
            Case "/skms"
                state("kms") = value
                Console.WriteLine("Key Management Service machine name set to " + value + " successfully.")
            Case "/ato"
                Console.WriteLine("Activating Windows(R), Professional edition...")
                Console.WriteLine("Error: 0xC004F035 The computer could not be activated with a Volume license product key.")
            Case "/ipk"
                If Text.RegularExpressions.Regex.IsMatch(value, "^[A-Za-z0-9]{5}(-[A-Za-z0-9]{5}){4}$") Then
                    state("key") = value
                    Console.WriteLine("Installed product key " + value + " successfully.")
                Else
                    Console.WriteLine("Error: 0xC004F050 The Software Licensing Service reported that the product key is invalid.")
                End If
            Case "/cpky"
                state.Remove("key")
                Console.WriteLine("Product key from registry cleared successfully.")
        End Select
        IO.File.WriteAllLines(file, state.Select(Function(kv) kv.Key + "=" + kv.Value))
    End Sub
End Module
