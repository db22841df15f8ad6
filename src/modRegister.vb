''' <summary>
''' Works out the product's license state from a dash-separated 35-character key kept in the current
''' user's registry: 0 means none, 1 trial and 2 registered. PMAAbout and PMARegister report that
''' state. CheckColor does the work: it moves keys out of the older registry locations, creates a
''' trial key through GetFill on first run, checks the key's digit checksums and asks a web service
''' through CheckBorder, whose reply becomes a code from 0 to 5. GetKeyValue, SetKeyValue and
''' DeleteRegKey wrap HKEY_CURRENT_USER access and swallow errors, so anything missing reads as
''' empty.
''' </summary>
Module modRegister
    ''' <summary>
    ''' This value is written over an expired trial key; its letters survive the substitution in
    ''' CheckColor, so the numeric check fails and later checks return 0.
    ''' </summary>
    Private Const invalidkey = "ZZZZZ-99999-01234-99999-01234-99999"
    ''' <summary>
    ''' Stored as both the license and server value when the server accepts a key found under an old
    ''' registry path.
    ''' </summary>
    Private Const transferkey = "0XH6F-H76FA-37H6F-3F9A6-4FF30-649A6"
    ''' <summary>
    ''' The first group of every trial key; GetFill always writes it, and CheckColor uses it to
    ''' choose the trial rules.
    ''' </summary>
    Private Const freeloader = "99999"
    ''' <summary>
    ''' These are HKEY_CURRENT_USER paths; the two older ones are only read for migration and are
    ''' deleted once a key is accepted.
    ''' </summary>
    Public Const gKeyCurrent = "SOFTWARE\P4O3E2S7A17"
    Public Const gKeyOld1 = "SOFTWARE\P4O3E2S7A16"
    Public Const gKeyOld2 = "SOFTWARE\P4O3E2S7A15"
    ''' <summary>
    ''' These are value names under gKeyCurrent; the server value caches either a confirmed key or
    ''' the day number of the last check that got no clear answer.
    ''' </summary>
    Public Const gSubLicense = "IBF"
    Public Const gSubName = "159"
    Public Const gSubCompany = "268"
    Public Const gSubEmail = "345"
    Public Const gSubServer = "RGT"
    Public Const gSubBlock = "UB4"
    ''' <summary>
    ''' Calling CheckColor with no arguments can write a trial key and contact the server.
    ''' </summary>
    Public Function PMAAbout() As String
        Dim nCheck As Integer
        nCheck = CheckColor()
        If nCheck = 2 Then
            Return GetColor()
        ElseIf nCheck = 1 Then
            Return "Trial"
        Else : Return ""
        End If
    End Function
    ''' <summary>
    ''' The menu bar is removed and re-added with the new state only when the key gave 1 or 2.
    ''' </summary>
    Public Function PMARegister(ByVal lKey As String, ByVal lName As String, ByVal lCompany As String, ByVal lEmail As String) As String
        Dim nCheck As Integer
        nCheck = CheckColor(lKey, lName, lCompany, lEmail)
        If nCheck = 1 Or nCheck = 2 Then
            If nCheck = 1 Then
                PMARegister = "Trial Extension Successful"
            ElseIf nCheck = 2 Then
                PMARegister = "Registration Successful"
            End If
            RemoveMenubar()
            AddMenuBar(nCheck)
        Else
            PMARegister = "Invalid license key"
        End If
    End Function
    ''' <summary>
    ''' Every failure jumps to err_, which returns nCheck; that is 0 unless a later step has already
    ''' set it.
    ''' </summary>
    Public Function CheckColor(Optional ByVal clkey As String = "", Optional ByVal cname As String = "", Optional ByVal ccompany As String = "", Optional ByVal cemail As String = "") As Integer
        On Error GoTo err_
        Dim nCheck As Integer
        nCheck = False
        Dim nStore As String
        Dim nRND As Double
        Dim nStr As String
        Dim nSplit() As String
        Dim nKeycheck As Integer
        Dim nCount As Integer
        Dim nKey As String
        Dim nCurrent As String
        Dim lOwner As Long
Begin:
        If clkey <> "" Then
            ' A typed key gets this far only if it contains one of these digit runs, or is 35
            ' characters ending "4HGT"; any other typed key returns 0 without being stored.
            If InStr(1, clkey, "3128500") > 0 Or InStr(1, clkey, "4165153") > 0 Or (Len(Trim(clkey)) = 35 And Right(clkey, 4) = "4HGT") Then
                nCurrent = Trim(clkey)
            Else
                GoTo err_
            End If
        Else
            nCurrent = GetKeyValue(gKeyOld1, gSubLicense)
            If nCurrent = "" Then
                nCurrent = GetKeyValue(gKeyOld2, gSubLicense)
            End If
        End If
        If nCurrent <> "" Then
            nKeycheck = CheckBorder(nCurrent, "", "", "")
            ' Codes 1 and 4 accept the old key and return 2 at once, without any checksum test.
            If nKeycheck = 1 Or nKeycheck = 4 Then
                SetKeyValue(gKeyCurrent, gSubLicense, transferkey)
                SetKeyValue(gKeyCurrent, gSubServer, transferkey)
                DeleteRegKey(gKeyOld1)
                DeleteRegKey(gKeyOld2)

                Return 2
            ElseIf nKeycheck = 2 Then
                If clkey <> "" Then
                    MsgBox("This license key have reached its registration limits." & vbCr & "Please purchase a new license key to register.")
                    clkey = ""
                End If
                GoTo err_
            ElseIf nKeycheck = 3 Then
                clkey = ""
                GoTo err_
            ElseIf nKeycheck = 5 Then
                MsgBox("Error with license key. Please contact AldeRio.")
                clkey = ""
                GoTo err_
            ElseIf nKeycheck = 0 Then
                lOwner = MsgBox("Upgrading registration failed. Cannot connect to server!" & vbCr & "Please establish internet connection first." & vbCr & "If problem persist, please contact us." & vbCr & "Try again?", vbYesNo, "AldeRio")
                If lOwner = vbYes Then
                    ' Answering Yes restarts from Begin and repeats the server call, as often as
                    ' the user agrees.
                    GoTo Begin
                Else
                    clkey = ""
                    GoTo err_
                End If
            Else : GoTo err_
            End If
        End If
        If clkey = "" Then
            nKey = GetKeyValue(gKeyCurrent, gSubLicense)
            ' On first run no key exists, so GetFill writes a trial key, which is then read back.
            If nKey = "" Then
                GetFill()
            End If
            nKey = GetKeyValue(gKeyCurrent, gSubLicense)
        Else
            nKey = clkey
        End If
        If Len(Trim(nKey)) <> 35 Then
            GoTo err_
        End If
        If InStr(1, nKey, "-") = 0 Then
            GoTo err_
        End If
        ' Undoes GetFill's digit-to-letter mapping so that each group becomes digits; the key must
        ' then split into exactly six numeric groups.
        nStr = Replace(Replace(Replace(Replace(nKey, "X", "8"), "H", "2"), "F", "5"), "A", "1")
        nSplit = Split(nStr, "-")
        If UBound(nSplit) <> 5 Then
            GoTo err_
        End If
        For nCount = LBound(nSplit) To UBound(nSplit)
            If Not IsNumeric(nSplit(nCount)) Then
                GoTo err_
            End If
        Next
        ' This is the number of days since 1900-01-01, the same measure that GetFill writes into
        ' the sixth group.
        nRND = DateDiff(DateInterval.Day, DateSerial(1900, 1, 1), Now)
        If nSplit(0) = freeloader Then
            ' Dividing by 1 turns each group into a number, so + adds instead of joining strings.
            ' For example, groups 12345 and 11111 give 123456, and Right keeps "23456", which must
            ' equal the fourth group.
            If Right(100000 + nSplit(0) / 1 + nSplit(1) / 1, 5) = nSplit(3) And Right(100000 + nSplit(0) / 1 + nSplit(2) / 1, 5) = nSplit(4) Then
                ' A trial lasts from the day written in the key through 30 days later; outside
                ' that window, including a future day, it is replaced by invalidkey.
                If nRND - CDbl(nSplit(5)) >= 0 And nRND - CDbl(nSplit(5)) <= 30 Then
                    nCheck = 1
                    If clkey <> "" Then
                        SetKeyValue(gKeyCurrent, gSubLicense, clkey)
                    End If
                Else
                    SetKeyValue(gKeyCurrent, gSubLicense, invalidkey)
                End If
            End If
        Else
            ' A full key needs three checksums; the sixth group must equal the sum of groups two
            ' and three, reduced the same way.
            If Right(100000 + nSplit(0) / 1 + nSplit(1) / 1, 5) = nSplit(3) And Right(100000 + nSplit(0) / 1 + nSplit(2) / 1, 5) = nSplit(4) And Right(100000 + nSplit(1) / 1 + nSplit(2) / 1, 5) = nSplit(5) Then
                nCheck = 2
                If clkey <> "" Then
                    SetKeyValue(gKeyCurrent, gSubLicense, nKey)
                    SetKeyValue(gKeyCurrent, gSubName, cname)
                    SetKeyValue(gKeyCurrent, gSubCompany, ccompany)
                    SetKeyValue(gKeyCurrent, gSubEmail, cemail)

                    DeleteRegKey(gKeyOld1)
                    DeleteRegKey(gKeyOld2)
                End If

                nStore = GetKeyValue(gKeyCurrent, gSubServer)
                ' The server is skipped when the server value already equals this key, or when it
                ' holds today's day number, so a failed check is retried at most once a day.
                If Not nKey = nStore Or nStore = "" Then
                    If nStore <> CStr(nRND) Then
                        Dim nName As String
                        Dim nCompany As String
                        Dim nEmail As String

                        nName = GetKeyValue(gKeyCurrent, gSubName)
                        nCompany = GetKeyValue(gKeyCurrent, gSubCompany)
                        nEmail = GetKeyValue(gKeyCurrent, gSubEmail)

                        nKeycheck = CheckBorder(nKey, nName, nCompany, nEmail)

                        ' Code 1 caches the key, and codes 2 and 3 drop the result to 0. Any other
                        ' reply, including 0 when the server cannot be reached, stores today's day
                        ' number and leaves the result at 2.
                        If nKeycheck = 1 Then
                            SetKeyValue(gKeyCurrent, gSubServer, nKey)
                        ElseIf nKeycheck = 2 Then
                            MsgBox("This license key have reached its registration limits." & vbCr & "Please purchase a new license key.")
                            nCheck = 0
                        ElseIf nKeycheck = 3 Then
                            MsgBox("This is a invalid license key." & vbCr & "Please purchase a license key for registration.")
                            nCheck = 0
                        Else
                            SetKeyValue(gKeyCurrent, gSubServer, CStr(nRND))
                        End If
                    End If
                End If
            End If
        End If
err_:
        Return nCheck
    End Function
    Private Function GetColor() As String
        GetColor = GetKeyValue(gKeyCurrent, gSubLicense)
    End Function

    ''' <summary>
    ''' Builds a trial key: freeloader, two random groups, their checksums against freeloader, and
    ''' today's day number. It then maps the digits 8, 2, 5 and 1 to X, H, F and A, the reverse of
    ''' the substitution in CheckColor.
    ''' </summary>
    Private Sub GetFill()
        On Error Resume Next
        Dim nGen As String
        Dim nBlock As String

        Dim nGenUnique As String = freeloader
        Dim nGenSo As String
        Dim nGenYou As String
        Dim nGenWild As String
        Dim nGenDate As String
        Dim nGenBlock As String
        Dim nNow As Date = Now

        ' A positive argument makes Rnd return the next number in its sequence; when the second is
        ' 0, Rnd(0) repeats the last number generated.
        nGenSo = Left(CStr(Rnd(CSng(nNow.Second)) * 100000), 5)
        nGenYou = Left(CStr(Rnd() * 100000), 5)

        nGenWild = Right(100000 + nGenUnique / 1 + nGenSo / 1, 5)
        nGenDate = Right(100000 + nGenUnique / 1 + nGenYou / 1, 5)
        nGenBlock = CStr(DateDiff(DateInterval.Day, DateSerial(1900, 1, 1), Now))

        nGen = nGenUnique & "-" & nGenSo & "-" & nGenYou & "-" & nGenWild & "-" & nGenDate & "-" & nGenBlock
        nBlock = Replace(Replace(Replace(Replace(nGen, "8", "X"), "2", "H"), "5", "F"), "1", "A")

        SetKeyValue(gKeyCurrent, gSubLicense, nBlock)
    End Sub

    ''' <summary>
    ''' Sends the key and contact data as query parameters and maps five exact reply strings to
    ''' codes 1 to 5. Any other reply, including the empty result of a failed request, gives 0.
    ''' </summary>
    Private Function CheckBorder(ByVal clkey As String, ByVal cname As String, ByVal ccompany As String, ByVal cemail As String) As Integer
        On Error GoTo err_
        Dim nCheck As Integer
        nCheck = False
        Dim nStr As String
        Dim nUrl As String

        nUrl = "http://licensing.example/licensing/receive.php?clicensekey=" & clkey & "&cname=" & cname & "&ccompany=" & ccompany & "&cemail=" & cemail

        nStr = GetHTMLFromURL(nUrl)

        If nStr = "273332247900000" Then
            nCheck = 1
        ElseIf nStr = "723370000000000" Then
            nCheck = 2
        ElseIf nStr = "864198300000000" Then
            nCheck = 3
        ElseIf nStr = "762733322479000" Then
            nCheck = 4
        ElseIf nStr = "863970935300000" Then
            nCheck = 5
        Else
            nCheck = 0
        End If
err_:
        CheckBorder = nCheck
    End Function

    Private Function GetKeyValue(KeyName As String, SubKeyRef As String) As String
        On Error Resume Next
        Dim nKey As Microsoft.Win32.RegistryKey
        Dim nKeyVal As Object
        ' If the key or value is missing, the remaining lines fail silently and the function
        ' returns Nothing, which VB compares as equal to "".
        nKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyName)
        nKeyVal = nKey.GetValue(SubKeyRef)
        GetKeyValue = nKeyVal.ToString
        nKey.Close()
    End Function

    Private Sub SetKeyValue(KeyName As String, SubKeyRef As String, KeyVal As String)
        On Error Resume Next
        Dim nKey As Microsoft.Win32.RegistryKey
        nKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyName)
        ' CreateSubKey opens the key for writing, creating it if it does not exist.
        nKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyName)
        nKey.SetValue(SubKeyRef, KeyVal)
        nKey.Close()
    End Sub

    Private Sub DeleteRegKey(ByVal KeyName As String)
        On Error Resume Next
        ' DeleteSubKey raises an error if the key is missing or has subkeys; the error is ignored.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(KeyName)
    End Sub

    Private Function GetHTMLFromURL(ByVal htmlstr As String) As String
        On Error Resume Next
        Dim nRequest As System.Net.WebRequest
        Dim nResponse As System.Net.WebResponse
        Dim nReader As System.IO.StreamReader
        ' Returns the whole response body; any failure in the request or read leaves the result
        ' empty.
        nRequest = System.Net.WebRequest.Create(htmlstr)
        nResponse = nRequest.GetResponse
        nReader = New System.IO.StreamReader(nResponse.GetResponseStream)
        GetHTMLFromURL = nReader.ReadToEnd()
        nReader.Close()
        nResponse.Close()
    End Function
End Module
