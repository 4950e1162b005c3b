' Stand-in for hkxcmd.exe, the outside converter between Havok XML and binary packfiles, which is
' a Windows program. It does the conversions the generators ask for, without Havok's format:
'   convert -v:WIN32|-v:AMD64 <in.xml> <out.hkx>  writes a packfile: the packfile magic, the
'       pointer size (4 or 8) at byte 16, then the XML text;
'   convert -v:xml <in.hkx> <out.xml>             writes the XML of such a packfile back.
' A missing input gives no output and exit code 1. Mono drops a backslash from an unquoted
' argument ("temporary_logs\a.xml" arrives as "temporary_logsa.xml"): such a name is split again
' at the folders that exist.
Imports System.IO

Module hkxcmd

    ReadOnly Magic As Byte() = {&H57, &HE0, &HE0, &H57, &H10, &HC0, &HC0, &H10}
    Const HeaderLength As Integer = 17

    Function Main(args As String()) As Integer
        If args.Length <> 4 OrElse args(0).ToLowerInvariant() <> "convert" Then
            Console.Error.WriteLine("usage: hkxcmd convert -v:WIN32|-v:AMD64|-v:xml <input> <output>")
            Return 2
        End If
        Dim mode As String = args(1).ToLowerInvariant()
        Dim input As String = FindPath(args(2), True)
        Dim output As String = FindPath(args(3), False)
        If input Is Nothing Then
            Console.Error.WriteLine("hkxcmd: input not found: " & args(2))
            Return 1
        End If
        Dim data As Byte() = File.ReadAllBytes(input)
        Dim isPackfile As Boolean = data.Length >= HeaderLength AndAlso data.Take(Magic.Length).SequenceEqual(Magic)
        Using outFile As FileStream = File.Create(output)
            If mode = "-v:xml" Then
                If isPackfile Then outFile.Write(data, HeaderLength, data.Length - HeaderLength) Else outFile.Write(data, 0, data.Length)
            ElseIf mode = "-v:win32" Or mode = "-v:amd64" Then
                Dim header(HeaderLength - 1) As Byte
                Magic.CopyTo(header, 0)
                header(16) = If(mode = "-v:win32", 4, 8)
                outFile.Write(header, 0, HeaderLength)
                If isPackfile Then outFile.Write(data, HeaderLength, data.Length - HeaderLength) Else outFile.Write(data, 0, data.Length)
            Else
                Console.Error.WriteLine("hkxcmd: unknown version " & args(1))
                Return 2
            End If
        End Using
        Console.WriteLine("hkxcmd: " & input & " -> " & output)
        Return 0
    End Function

    ' The path an argument names: as written when it holds a separator or names an existing
    ' input; otherwise split at the longest existing folder names, as if backslashes stood there.
    Function FindPath(arg As String, mustExist As Boolean) As String
        Dim plain As String = arg.Replace("\", "/")
        If plain.Contains("/") OrElse (mustExist And File.Exists(plain)) Then Return If(Not mustExist Or File.Exists(plain), plain, Nothing)
        Return Split("", plain, mustExist)
    End Function

    Function Split(folder As String, rest As String, mustExist As Boolean) As String
        For i As Integer = rest.Length - 1 To 1 Step -1
            Dim candidate As String = Path.Combine(folder, rest.Substring(0, i))
            If Directory.Exists(candidate) Then
                Dim found As String = Split(candidate, rest.Substring(i), mustExist)
                If found IsNot Nothing Then Return found
            End If
        Next
        Dim whole As String = Path.Combine(folder, rest)
        Return If(Not mustExist Or File.Exists(whole), whole, Nothing)
    End Function

End Module
