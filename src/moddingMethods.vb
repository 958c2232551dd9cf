' Decides whether a mod is activated by building identifier strings from hashes of the user name,
' the current time and the processor ID, then looking for text files that carry matching segments.
' The constructor runs one of two checks, and each check sets the public bloaded flag that message
' reads later. The processor ID comes from an asynchronous WMI query: two event handlers fill the
' shared procID and bProcIDObtained fields while the check polls with Script.Wait. Both checks
' also write the user and processor details to a text file under the scripts folder before
' scanning.
Imports GTA
Imports GTA.Math
Imports System.IO
Imports System.Security.Cryptography
Imports System.Management

Public Class moddingMethods

    ''' <summary>
    ''' Set by IdentifierCompleted; the checks reset it to False before each query and poll it until
    ''' the query completes.
    ''' </summary>
    Private bProcIDObtained As Boolean = False
    ''' <summary>
    ''' Last row delivered by the WMI query; only IdentifierReady writes it.
    ''' </summary>
    Private searcherObtain As ManagementObject
    ''' <summary>
    ''' Processor ID from the query; each check copies it into its own local of the same name after
    ''' the wait loop.
    ''' </summary>
    Private procID As String = ""

    ''' <summary>
    ''' Hex-encodes the MD5 digest two lowercase digits per byte, so the result is always 32
    ''' characters; the fixed-width layout of the identifier strings depends on this.
    ''' </summary>
    Private Function getMd5Hash(ByRef text As String) As String
        Dim MD5Enc As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        ' Encoding.ASCII turns every non-ASCII character into '?', so "José" and "Jos?" hash the
        ' same.
        Dim hashtext As Byte() = MD5Enc.ComputeHash(System.Text.Encoding.ASCII.GetBytes(text))
        Dim encrypted As String = Nothing
        For Each hbyte As Byte In hashtext
            encrypted += hbyte.ToString("x2")
        Next
        Return encrypted
    End Function

    ''' <summary>
    ''' Same scheme as getMd5Hash, but the SHA-256 digest gives 64 hex characters, which fills
    ''' positions 0 to 63 of each identifier string.
    ''' </summary>
    Private Function getHash256(ByVal text As String) As String
        Dim SHA256Enc As SHA256CryptoServiceProvider = New SHA256CryptoServiceProvider()
        Dim hashtext() As Byte = System.Text.Encoding.ASCII.GetBytes(text)
        hashtext = SHA256Enc.ComputeHash(hashtext)
        Dim encrypted As String = Nothing
        For Each hbyte As Byte In hashtext
            encrypted += hbyte.ToString("x2")
        Next
        Return encrypted
    End Function

    ''' <summary>
    ''' Replaces each accented letter with the plain letter at the same index in c2, so the two
    ''' strings must stay the same length (46) and in the same order; for example, "José" becomes
    ''' "Jose". Any other character passes through unchanged.
    ''' </summary>
    Private Function replaceLetters(ByVal text As String) As String
        Dim c1 As String = "áàãâäéèêëíìîïóòõôöúùûüçÁÀÃÂÄÉÈÊËÍÌÎÏÓÒÕÖÔÚÙÛÜÇ"
        Dim c2 As String = "aaaaaeeeeiiiiooooouuuucAAAAAEEEEIIIIOOOOOUUUUC"
        Dim st As String = ""
        Dim i As Integer
        For i = 0 To text.Length - 1
            Dim c As Integer = c1.IndexOf(text(i))
            If c > -1 Then
                st += c2(c)
            Else
                st += text(i)
            End If
        Next
        Return st
    End Function
    ''' <summary>
    ''' ObjectReady handler: runs once per returned row, so on a machine with several processors the
    ''' last row read sets procID.
    ''' </summary>
    Private Sub IdentifierReady(ByVal sender As Object, ByVal obj As System.Management.ObjectReadyEventArgs)
        searcherObtain = obj.NewObject
        procID = searcherObtain.Properties("processorID").Value.ToString
    End Sub
    ''' <summary>
    ''' Completed handler: only sets the flag, which ends the polling loop in isEnabled or isAct.
    ''' </summary>
    Private Sub IdentifierCompleted(ByVal sender As Object, ByVal obj As System.Management.CompletedEventArgs)
        bProcIDObtained = True
    End Sub

    ''' <summary>
    ''' True only after a scanned file matched; both checks set it to False on every failure path.
    ''' </summary>
    Public bloaded As Boolean = False
    ''' <summary>
    ''' Shows the activation notice as a notification and as a 15000 ms subtitle, but only while
    ''' bloaded is False.
    ''' </summary>
    Public Sub message(ByVal sName As String)
        If Not bloaded Then
            UI.Notify(sName & " mod is not activated, use link from readme.txt to do it...")
            UI.ShowSubtitle(sName & " mod is not activated, use link from readme.txt to do it...", 15000)
        End If
    End Sub
    ''' <summary>
    ''' With bV2 True (the default) only isAct runs. With bV2 False, bloaded is still False, so
    ''' isEnabled runs instead.
    ''' </summary>
    Public Sub New(ByVal slInfo As String, Optional ByVal blognow As Boolean = False, Optional ByVal bV2 As Boolean = True)

        If bV2 Then isAct(slInfo, blognow)
        If bloaded OrElse bV2 Then Exit Sub
        isEnabled(slInfo, blognow)
    End Sub

    ''' <summary>
    ''' Returns the fixed vector (25, 50, 26): X = dist, Y = dist * 2, Z = dist + 1.
    ''' </summary>
    Public Function getTargetedFace() As Vector3
        Dim dist As Double = 25
        Dim rayHit As Vector3
        Dim targetRay As New Vector3(dist, dist * 2, dist + 1)
        Dim targetRayNormalized As Vector3 = Vector3.Normalize(targetRay)
        rayHit = targetRay + targetRayNormalized
        Dim r As Vector2
        r.X = targetRay.X * 0.5
        r.Y = targetRay.Y - targetRay.Z
        Return targetRay
    End Function
    ''' <summary>
    ''' Stricter check: it searches every subfolder, and a file passes only if both the user segment
    ''' and the processor segment sit at the same offsets as in the computed identifier.
    ''' </summary>
    Private Function isEnabled(ByVal slInfo As String, Optional ByVal blogNow As Boolean = False) As Boolean
        Try
            Dim user As String = Environment.UserDomainName & "\" + Environment.UserName
            Dim dt As String = String.Format("{0:dd/MM/yyyy/HH/mm/ss}", DateTime.Now)
            Dim procID As String = ""
            Dim pcID As String = ""
            If procID = "" Then
                Dim searcher As ManagementObjectSearcher
                Dim rnd As New Random(Now.Millisecond)
                ' Waits a random 100 to 299 ms first, because Random.Next excludes its upper
                ' bound.
                Script.Wait(rnd.Next(100, 300))
                Dim options As ManagementOperationObserver = New ManagementOperationObserver()
                AddHandler options.ObjectReady, AddressOf IdentifierReady
                AddHandler options.Completed, AddressOf IdentifierCompleted
                bProcIDObtained = False
                searcher = New ManagementObjectSearcher("Select processorID From Win32_Processor")
                ' Get with an observer returns immediately; results arrive through the two
                ' handlers wired above.
                searcher.Get(options)
                ' This loop ends only after Completed fires; Script.Wait gives control back to the
                ' game between polls.
                While Not bProcIDObtained
                    Script.Wait(50)
                End While
                Script.Wait(100)
                procID = Me.procID
            End If
            If (Not IO.File.Exists(".\scripts\LorveTia.userID.txt")) OrElse pcID = "" Then
                Try
                    Dim s1 As StreamWriter = New StreamWriter(".\scripts\LorveTia.userID.txt")
                    ' Writes user.processorID.UserInteractive.runtimeVersion, replacing any
                    ' earlier content of the file.
                    s1.Write(user + "." + procID + "." + System.Environment.UserInteractive.ToString + "." + System.Environment.Version.ToString())
                    s1.Close()
                    s1.Dispose()
                Catch

                End Try
            End If
            Dim aimP As GTA.Math.Vector3 = getTargetedFace()
            ' Layout of the identifier: 0–63 is the SHA-256 of the time, 64–95 is the MD5 of user
            ' plus slInfo, 96–127 is the MD5 of the time, and 128–159 is the MD5 of the hashed
            ' processor ID. Only the two segments that do not depend on the time are compared.
            Dim idents As String = getHash256(dt) + getMd5Hash((user & slInfo)) + getMd5Hash(dt) + getMd5Hash(getHash256(procID + "45gas65hj45"))
            ' Same layout, but the user name has its accents folded first, which changes the 64–95
            ' segment whenever the name has accented letters.
            Dim identsV2 As String = getHash256(dt) + getMd5Hash(replaceLetters(user) + slInfo) + getMd5Hash(dt) + getMd5Hash(getHash256(procID + "45gas65hj45"))
            Dim d As New IO.DirectoryInfo(".\")
            Dim Files As IO.FileInfo() = d.GetFiles("*.txt", SearchOption.AllDirectories)
            Dim file As FileInfo
            Dim fileR As String
            Dim accsR As String
            Dim identsR As String
            For Each file In Files
                Try
                    fileR = My.Computer.FileSystem.ReadAllText(file.FullName)
                    accsR = idents.Substring(64, 32)
                    identsR = idents.Substring(128, 32)
                    ' A file shorter than 160 characters throws here; the inner Catch skips it and
                    ' moves on to the next file.
                    Dim accsR1 As String = fileR.Substring(64, 32)
                    Dim identsR1 As String = fileR.Substring(128, 32)
                    If identsR = identsR1 AndAlso accsR = accsR1 Then
                        bloaded = True
                        Return True
                    End If
                    accsR = identsV2.Substring(64, 32)
                    identsR = identsV2.Substring(128, 32)
                    ' Second form: the two segments may appear anywhere in the file, not only at
                    ' fixed offsets.
                    If fileR.Contains(identsR) AndAlso fileR.Contains(accsR) Then
                        bloaded = True
                        Return True
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            THelper.logMsg("Error activating: " & ex.Message, True, True, False)
        End Try
        bloaded = False
        Return False
    End Function
    ''' <summary>
    ''' Looser check: only the processor segment (128–159) must match, and slInfo is hashed into
    ''' that segment, so each mod name needs its own match.
    ''' </summary>
    Private Function isAct(ByVal slInfo As String, Optional ByVal blogNow As Boolean = False) As Boolean
        Try
            Dim user As String = Environment.UserDomainName & "\" + Environment.UserName
            Dim dt As String = String.Format("{0:dd/MM/yyyy/HH/mm/ss}", DateTime.Now)
            Dim procID As String = ""
            Dim pcID As String = ""
            If procID = "" Then
                Dim searcher As ManagementObjectSearcher
                Dim rnd As New Random(Now.Millisecond)
                Script.Wait(rnd.Next(100, 300))
                Dim options As ManagementOperationObserver = New ManagementOperationObserver()
                AddHandler options.ObjectReady, AddressOf IdentifierReady
                AddHandler options.Completed, AddressOf IdentifierCompleted
                bProcIDObtained = False
                searcher = New ManagementObjectSearcher("Select processorID From Win32_Processor")
                searcher.Get(options)
                While Not bProcIDObtained
                    Script.Wait(50)
                End While
                Script.Wait(100)
                procID = Me.procID
            End If
            If (Not IO.File.Exists(".\scripts\LorveTia.userID.txt")) OrElse pcID = "" Then
                Try
                    Dim s1 As StreamWriter = New StreamWriter(".\scripts\LorveTia.userID.txt")
                    s1.Write(user + "." + procID + "." + System.Environment.UserInteractive.ToString + "." + System.Environment.Version.ToString())
                    s1.Close()
                    s1.Dispose()
                Catch

                End Try
            End If
            Dim aimP As GTA.Math.Vector3 = getTargetedFace()
            Dim idents As String = getHash256(dt) + getMd5Hash((user & slInfo)) + getMd5Hash(dt) + getMd5Hash(getHash256(procID + "45gas65hj45" + slInfo))
            Dim identsV2 As String = getHash256(dt) + getMd5Hash(replaceLetters(user) + slInfo) + getMd5Hash(dt) + getMd5Hash(getHash256(procID + "45gas65hj45" + slInfo))

            Dim d As New IO.DirectoryInfo(".\")
            ' Unlike isEnabled, this searches only the current folder itself, with no subfolders;
            ' the scripts folder is scanned separately below.
            Dim Files As IO.FileInfo() = d.GetFiles("*.txt")
            Dim file As FileInfo
            Dim fileR As String

            Dim accsR As String
            Dim identsR As String
            For Each file In Files
                Try
                    fileR = My.Computer.FileSystem.ReadAllText(file.FullName)

                    accsR = idents.Substring(64, 32)
                    identsR = idents.Substring(128, 32)
                    Dim accsR1 As String = fileR.Substring(64, 32)
                    Dim identsR1 As String = fileR.Substring(128, 32)
                    ' A match at offset 128 is enough here; the user segment is computed but never
                    ' compared.
                    If identsR = identsR1 Then
                        bloaded = True
                        Return True
                    End If

                    accsR = identsV2.Substring(64, 32)
                    identsR = identsV2.Substring(128, 32)
                    If fileR.Contains(identsR) Then
                        bloaded = True
                        Return True
                    End If
                Catch ex As Exception

                End Try
            Next
            ' Second pass with the same tests on the text files directly inside the scripts
            ' folder.
            Files = New IO.DirectoryInfo(".\scripts\").GetFiles("*.txt")
            For Each file In Files
                Try
                    fileR = My.Computer.FileSystem.ReadAllText(file.FullName)

                    accsR = idents.Substring(64, 32)
                    identsR = idents.Substring(128, 32)
                    Dim accsR1 As String = fileR.Substring(64, 32)
                    Dim identsR1 As String = fileR.Substring(128, 32)
                    If identsR = identsR1 Then
                        bloaded = True
                        Return True
                    End If

                    accsR = identsV2.Substring(64, 32)
                    identsR = identsV2.Substring(128, 32)
                    If fileR.Contains(identsR) Then
                        bloaded = True
                        Return True
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            ' Reached only for errors outside the per-file Try, such as a failed WMI setup or a
            ' folder that cannot be listed.
            THelper.logMsg("Error activating: " & ex.Message, True, True, False)
        End Try
        bloaded = False
        Return False
    End Function
End Class
