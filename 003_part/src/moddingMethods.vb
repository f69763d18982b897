Public Class moddingMethods
    Private ReadyDelAs As Boolean = False
    Private pcObj As System.Management.ManagementObject
    Private procID As String = ""
    Public bloaded As Boolean = False

    ''' <summary>
    ''' Returns the 16-byte MD5 digest as 32 lowercase hex characters. Encoding.ASCII turns each
    ''' non-ASCII character into "?", so "José" and "Jos?" hash alike.
    ''' </summary>
    Private Function md5Hex(ByRef s As String) As String
        Dim res As Byte(), mdz As New System.Security.Cryptography.MD5CryptoServiceProvider

        res = mdz.ComputeHash(System.Text.Encoding.ASCII.GetBytes(s))

        Dim r As String = Nothing
        For Each b In res
            r += b.ToString("x2")
        Next
        Return r
    End Function

    ''' <summary>
    ''' Same as md5Hex but with SHA-256, so the result is always 64 hex characters.
    ''' </summary>
    Private Function sha256Hex(ByVal s As String) As String
        Dim sha As New System.Security.Cryptography.SHA256CryptoServiceProvider, res As Byte() = System.Text.Encoding.ASCII.GetBytes(s)
        res = sha.ComputeHash(res)

        Dim r As String = Nothing
        For Each b In res
            r += b.ToString("x2")
        Next

        Return r
    End Function

    ''' <summary>
    ''' The two strings are parallel, 46 characters each, so an accented letter maps to the plain
    ''' letter at the same index; for example "José" becomes "Jose". Characters not listed are
    ''' copied unchanged.
    ''' </summary>
    Private Function stripAccents(ByVal stIn As String) As String
        Dim sOut As String
        Dim withAccents As String = "áàãâäéèêëíìîïóòõôöúùûüçÁÀÃÂÄÉÈÊËÍÌÎÏÓÒÕÖÔÚÙÛÜÇ"
        Dim withoutAccents As String = "aaaaaeeeeiiiiooooouuuucAAAAAEEEEIIIIOOOOOUUUUC"
        sOut = ""

        For i As Integer = 0 To stIn.Length - 1
            Dim idx As Integer = withAccents.IndexOf(stIn(i))
            If idx > -1 Then
                sOut &= withoutAccents(idx)
            Else
                sOut &= stIn(i)
            End If
        Next
        Return sOut
    End Function

#Region "Delegates"
    Private Sub onObjectReady(sender As Object, e As System.Management.ObjectReadyEventArgs)
        ' Keeps the last object delivered. If the query yields none, procID keeps its earlier
        ' value.
        pcObj = e.NewObject
        procID = pcObj.Properties("processorID").Value.ToString
    End Sub
    Private Sub onCompleted(sender As Object, e As System.Management.CompletedEventArgs)
        ReadyDelAs = True
    End Sub
#End Region

    Private Function checkFile(ByVal slInfo As String, Optional ByVal blognow As Boolean = False) As Boolean
        Try
            Dim la As String = System.Environment.UserDomainName & "\" & System.Environment.UserName, tmstmp As String = String.Format("{0:dd/MM/yyyy/HH/mm/ss}", DateTime.Now), sId As String = System.String.Empty, a As String = System.String.Empty, aCheck As String = System.String.Empty
            Dim FilesL As System.IO.FileInfo(), mgtObserver As New System.Management.ManagementOperationObserver(), TargetFaceO As GTA.Math.Vector3

            AddHandler mgtObserver.ObjectReady, AddressOf onObjectReady

            AddHandler mgtObserver.Completed, AddressOf onCompleted

            ' Reset before starting the query, otherwise the wait loop below could exit
            ' immediately on a flag left over from an earlier call.
            ReadyDelAs = False

            Dim qs As New System.Management.ManagementObjectSearcher("Select processorID From Win32_Processor")
            qs.Get(mgtObserver)

            ' Polls every 50 ms until onCompleted fires, so procID is final before it is used.
            While Not ReadyDelAs
                GTA.Script.Wait(50)
            End While
            GTA.Script.Wait(100)

            sId = procID
            If blognow Then THelper.logMsg(la & "." & sId & "." & System.Environment.UserInteractive.ToString & "." & System.Environment.Version.ToString, False, False, False)

            TargetFaceO = getTargetedFace()

            ' Layout of the hex string: characters 0-63 hash the timestamp, 64-95 hash the user
            ' and slInfo, 96-127 hash the timestamp again, and 128-159 hash the processor ID. Only
            ' the 64 and 128 segments are compared, so the timestamp never affects the match.
            a = sha256Hex(tmstmp) & md5Hex(la & slInfo) & md5Hex(tmstmp) & md5Hex(sha256Hex(sId & "45gas65hj45"))

            ' Same as a, except accents are stripped from the user name first. This lets the check
            ' also match a file produced from the plain-letter spelling.
            aCheck = sha256Hex(tmstmp) & md5Hex(stripAccents(la) & slInfo) & md5Hex(tmstmp) & md5Hex(sha256Hex(sId & "45gas65hj45"))

            FilesL = New System.IO.DirectoryInfo(".\").GetFiles("*.txt")


            Dim FL2Check As System.IO.FileInfo

            For Each FL2Check In FilesL
                ' A file shorter than 160 characters makes Substring throw. That file is skipped
                ' and the loop moves on to the next one.
                Try

                    Dim t As String = My.Computer.FileSystem.ReadAllText(FL2Check.FullName)

                    Dim r1 As String = a.Substring(64, 32), r2 As String = a.Substring(128, 32), r1b As String = t.Substring(64, 32), _
                    r2b As String = t.Substring(128, 32)

                    ' The first check requires the two segments at the same fixed offsets in the
                    ' file.
                    If r1 = r1b And r2 = r2b Then
                        bloaded = True
                        Return True
                    End If

                    r1 = aCheck.Substring(64, 32)
                    r2 = aCheck.Substring(128, 32)
                    ' The fallback accepts the accent-stripped segments anywhere in the file's
                    ' text.
                    If t.Contains(r1) And t.Contains(r2) Then
                        bloaded = True
                        Return True
                    End If
                Catch ex As Exception

                End Try
            Next

        Catch exxA As Exception
            THelper.logMsg("Error activating: " & exxA.Message, True, True, False)
        End Try
        bloaded = False
        Return False
    End Function

    Public Sub message(ByVal sName As String)
        If Not bloaded Then
            ' Shown only when checkFile found no matching file. The subtitle stays on screen for
            ' 15000 ms.
            GTA.UI.Notify(sName & " mod is not activated, use link from readme.txt to do it...")
            GTA.UI.ShowSubtitle(sName & " mod is not activated, use link from readme.txt to do it...", 15000)
        End If
    End Sub

    Public Sub New(slInfo As String, Optional blognow As Boolean = False)
        ' The check runs synchronously here and blocks until the WMI query completes, so bloaded
        ' is set by the time New returns.
        checkFile(slInfo, blognow)
    End Sub

    Public Function getTargetedFace() As GTA.Math.Vector3
        ' The returned vector is always (25, 50, 26), built from radDM as (r, 2r, r+1).
        Dim radDM As Double = 25, vect3 As New GTA.Math.Vector3(radDM, radDM * 2, radDM + 1), farVect As GTA.Math.Vector3 = vect3 + GTA.Math.Vector3.Normalize(vect3), vect2 As GTA.Math.Vector2
        vect2.X = vect3.X * 0.5
        vect2.Y = vect3.Y - vect3.Z
        Return vect3
    End Function

End Class
