REM Jamila
REM 0.0.2
Imports System
Imports System.Web
Imports System.Net
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic

''' <summary>
''' Wraps calls to a server-side CGI at the URL set by initUrl. callFunc posts its arguments as JSON
''' and parses a JSON reply, while callFuncRaw posts multipart form data with files and returns the
''' raw text. The JSON writer and reader handle arrays and COM Scripting.Dictionary objects, which
''' they recognise by TypeName.
''' </summary>
Public Class Jamila

    ''' <summary>
    ''' Error numbers passed to Err.Raise: 10000 when the reply carries a non-empty "error" value,
    ''' 10001 when callFuncRaw has nothing to send, and 10002 when the server answers with a status
    ''' other than OK.
    ''' </summary>
    Private Const CstErrJamilaCall As Long = 10000 ' Jamilaエラー
    Private Const CstErrNoneParam As Long = 10001 ' 引数なし
    Private Const CstErrCGIError As Long = 10002 ' CGI戻り値異常

    Private goXmlHttp As Object
    ''' <summary>
    ''' Target URL for both callFunc and callFuncRaw; initUrl must set it before either is called,
    ''' because WebRequest.Create receives it as is.
    ''' </summary>
    Private gsUrl As String
    ''' <summary>
    ''' Created on first use by initGoScr and then kept, so the control and its JScript setting last
    ''' as long as this object.
    ''' </summary>
    Private goScr As Object ' スクリプトコントローラー

    ' 2012/03/29 ActiveXの生成関数
    Public Function CreateObject(ByVal progID As String, _
                                  Optional ByVal serverName As String = "") As Object
        ' Any failure from Interaction.CreateObject, such as an unregistered ProgID, is caught and
        ' turned into a Nothing result instead of an exception.
        Try
            ' A blank or all-space serverName creates the object locally; any other value creates
            ' it on that server.
            If RTrim(serverName) = "" Then
                CreateObject = Interaction.CreateObject(progID)
            Else
                CreateObject = Interaction.CreateObject(progID, serverName)
            End If
        Catch
            CreateObject = Nothing
        End Try
    End Function

    ' 2012/10/08 スクリプトコントローラーの作成、初期設定
    Private Sub initGoScr()
        ' escapeJS and unescapeJS both call this before using goScr, so the control is built once
        ' and reused.
        If goScr Is Nothing Then
            goScr = CreateObject("MSScriptControl.ScriptControl", "")
            goScr.Language = "JScript" ' Javascriptスクリプトを使用
        End If

    End Sub

    ' 2012/03/28 コンストラクタ
    Public Sub New()
    End Sub

    ' 2012/03/28 初期化処理
    Public Sub initUrl(ByVal sUrl As String)
        gsUrl = sUrl
    End Sub

    ' 2012/10/10 CGI呼び出し
    Public Function callFunc(ParamArray args()) As Object
        Dim baData() As Byte
        Dim sPostData As String
        Dim oWReq As WebRequest
        Dim oWStream As Stream
        Dim oWRes As WebResponse
        Dim oRStream As Stream
        Dim oRReader As StreamReader
        Dim sResp As String
        Dim oRet(1) As Object ' 復帰値オブジェクト:[0]:戻り値状態、[1]:戻り値
        Dim oRetObj As Object ' 一時オブジェクト
        ' toJSON sees the ParamArray's TypeName "Object()" and writes all the arguments as one JSON
        ' array.
        sPostData = "_prm=" & HttpUtility.UrlEncode(toJSON(args))
        ' The JSON has already been URL-encoded into the _prm form field, so the body is plain
        ' ASCII and Encoding.ASCII loses nothing.
        baData = Encoding.ASCII.GetBytes(sPostData)
        oWReq = WebRequest.Create(gsUrl)
        oWReq.Method = "POST"
        oWReq.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength is the byte count of the body and must be set before GetRequestStream is
        ' opened.
        oWReq.ContentLength = baData.Length
        oWStream = oWReq.GetRequestStream
        oWStream.Write(baData, 0, baData.Length)
        oWStream.Close()
        ' A non-success status throws a WebException here; callFunc doesn't catch it, unlike
        ' callFuncRaw, which reads the error body.
        oWRes = oWReq.GetResponse()
        oRStream = oWRes.GetResponseStream
        oRReader = New StreamReader(oRStream)
        sResp = oRReader.ReadToEnd()
        oRReader.Close()
        ' fromJSON returns a two-element array whose element 0 holds the parsed reply, read below
        ' as an object with "error" and "result" keys, e.g. {"error":"","result":{...}}.
        oRetObj = fromJSON(sResp)
        If oRetObj(0)("error") <> "" Then
            Err.Raise(CstErrJamilaCall, "Jamila CallFunc", oRetObj(0)("error"))
        Else
            ' The first element of the returned pair is True when result parsed to a Dictionary
            ' and False for anything else, such as a string or array; the second element is the
            ' result itself.
            If TypeName(oRetObj(0)("result")) = "Dictionary" Then
                oRet(0) = True
                oRet(1) = oRetObj(0)("result")
            Else
                oRet(0) = False
                oRet(1) = oRetObj(0)("result")
            End If
        End If
        callFunc = oRet

    End Function

    ''' <summary>
    ''' Chooses the output form from TypeName: names ending in "()" are arrays, "Dictionary" is a
    ''' Scripting.Dictionary, "String" is escaped and quoted, and any other value is concatenated
    ''' inside quotes. Numbers and booleans therefore become JSON strings; for example, an Object()
    ''' holding 5 and "a" gives ["5", "a"].
    ''' </summary>
    Public Function toJSON(ByVal vVal As Object) As String
        Dim sRes As String
        Dim sRetVal As String
        Dim xKeys As Object
        Dim i As Long
        If Right(TypeName(vVal), 2) = "()" Then '型が配列
            sRes = "["
            For i = LBound(vVal) To UBound(vVal)
                sRetVal = toJSON(vVal(i))
                If sRetVal <> "" Then
                    ' A comma goes before an item only once something follows the opening bracket,
                    ' so there is no leading or trailing comma.
                    If sRes <> "[" Then
                        sRes = sRes & ", "
                    End If
                    sRes = sRes & sRetVal
                End If
            Next i
            sRes = sRes & "]"
        ElseIf TypeName(vVal) = "Dictionary" Then 'ディクショナリ
            sRes = "{"
            xKeys = vVal.Keys
            ' The Keys array is indexed from 0. Each key also goes through toJSON, so a string key
            ' comes out quoted.
            For i = 0 To vVal.Count - 1
                If sRes <> "{" Then
                    sRes = sRes & ", "
                End If
                sRes = sRes & toJSON(xKeys(i)) & ":" & toJSON(vVal.Item(xKeys(i)))
            Next i
            sRes = sRes & "}"
        ElseIf TypeName(vVal) = "String" Then 'ストリング
            ' Backslashes are doubled first, so the backslashes added later for line breaks and
            ' quotes aren't doubled again. CRLF is replaced before a lone CR or LF, so one Windows
            ' line break becomes a single \n rather than two.
            vVal = Replace(vVal, "\", "\\") ' バックスラッシュかかる
            vVal = Replace(vVal, vbCrLf, "\n") ' 改行
            vVal = Replace(vVal, vbCr, "\n") ' 改行
            vVal = Replace(vVal, vbLf, "\n") ' 改行
            sRes = """" & Replace(vVal, """", "\""") & """"
        Else 'その他
            sRes = """" & vVal & """"
        End If
        toJSON = sRes
    End Function

    ''' <summary>
    ''' Returns the prefix of sObj from its opening sBgn up to the matching sEnd, counting nesting,
    ''' skipping the character after a backslash and ignoring delimiters inside quoted strings. For
    ''' example "{a:{}}, x" with braces gives "{a:{}}". If the first character isn't sBgn it returns
    ''' "", and if nothing matches it returns all of sObj.
    ''' </summary>
    Private Function divNext(ByVal sObj As String, ByVal sBgn As String, ByVal sEnd As String) As String
        Dim iCont As Long
        Dim xSkp As Boolean
        Dim xStr As Boolean
        Dim sTmp As String
        Dim i As Long
        divNext = ""
        If Mid(sObj, 1, 1) <> sBgn Then
            ' 1文字目と検索文字が異なっているとき
        Else
            ' Depth starts at 1 for the opening delimiter at position 1, and scanning starts at
            ' position 2. For example, with quotes as both delimiters, "ab",1 returns "ab" (quotes
            ' included) once depth drops to 0 at the closing quote.
            iCont = 1
            xSkp = False
            For i = 2 To Len(sObj)
                If xSkp = False Then
                    sTmp = Mid(sObj, i, 1)
                    ' Checking sEnd before sBgn lets a quote close a string when both delimiters
                    ' are the same character.
                    If sTmp = sEnd And Not xStr Then
                        iCont = iCont - 1
                    ElseIf sTmp = sBgn And Not xStr Then
                        iCont = iCont + 1
                    ElseIf sTmp = """" Then
                        xStr = Not xStr
                    ElseIf sTmp = "\" Then
                        ' The character after a backslash is skipped entirely, so an escaped quote
                        ' or bracket neither toggles string mode nor changes depth.
                        xSkp = True
                    End If
                    If iCont <= 0 Then
                        divNext = Left(sObj, i)
                        Exit Function
                    End If
                Else
                    xSkp = False
                End If
            Next i
            divNext = sObj
        End If
    End Function

    ''' <summary>
    ''' True only when the first character is "{"; an empty string gives False.
    ''' </summary>
    Private Function isJSONObj(ByVal sVal As String) As Boolean
        If Left(sVal, 1) = "{" Then
            isJSONObj = True
        Else
            isJSONObj = False
        End If
    End Function

    ''' <summary>
    ''' Both branches parse the same way; only the label stored in element 1, "Object" or "Not
    ''' Object", depends on the first character.
    ''' </summary>
    Public Function fromJSON(ByVal sVal As String) As Object
        Dim lPos As Long
        Dim vRet(1) As Object
        lPos = 1
        If Left(sVal, 1) = "{" Then
            vRet(1) = "Object"
            vRet(0) = fromJSONwk(sVal, lPos)
        Else
            vRet(1) = "Not Object"
            vRet(0) = fromJSONwk(sVal, lPos)
        End If
        fromJSON = vRet
    End Function

    ''' <summary>
    ''' Parses one value starting at lPos, then moves lPos past it and any spaces or tabs after it.
    ''' Arrays and objects are cut out with divNext, and their inner text, without delimiters, goes
    ''' to setArray or setDic. Anything else goes to unescQuote. When lPos is past the end, it
    ''' returns Nothing and leaves lPos unchanged.
    ''' </summary>
    Private Function fromJSONwk(ByVal sVal As String, ByRef lPos As Long) As Object
        Dim nRes As Object
        Dim ndRes As Object
        Dim sNow As String
        Dim sPrm As String
        nRes = Nothing
        If lPos <= Len(sVal) Then
            sPrm = Mid(sVal, lPos, 1)
            If sPrm = "[" Then ' 先頭文字が配列の時配列を取得
                sNow = divNext(Mid(sVal, lPos), sPrm, "]")
                nRes = setArray(Mid(sNow, 2, Len(sNow) - 2))
            ElseIf sPrm = "{" Then
                sNow = divNext(Mid(sVal, lPos), sPrm, "}")
                ndRes = CreateObject("Scripting.Dictionary", "")
                setDic(ndRes, Mid(sNow, 2, Len(sNow) - 2))
                nRes = ndRes
            Else
                If Mid(sVal, lPos, 1) = """" Then
                    ' divNext gets all of sVal here rather than the text from lPos; every caller
                    ' in this class starts lPos at 1, so the two agree.
                    sNow = divNext(sVal, """", """")
                Else
                    ' A bare token such as 123 or true takes the whole of sVal, so setDic and
                    ' setArray cut such tokens out before passing them in.
                    sNow = sVal
                End If
                nRes = unescQuote(sNow)
            End If
            lPos = lPos + Len(sNow)
            Do
                If lPos > Len(sVal) Then
                    Exit Do
                End If
                If Mid(sVal, lPos, 1) <> " " And Mid(sVal, lPos, 1) <> vbTab Then
                    Exit Do
                End If
                lPos = lPos + 1
            Loop
        End If
        fromJSONwk = nRes
    End Function

    Private Function unescQuote(ByVal sVal As String) As String
        ' Only \\, \n and \" are turned back, read from left to right; other escape sequences stay
        ' as they are.
        sVal = System.Text.RegularExpressions.Regex.Replace(sVal, "\\[\\n]", Function(m) If(m.Value = "\n", vbLf, "\"))
        ' A quoted value loses its outer quotes, and each \" inside becomes a plain quote;
        ' unquoted text is returned after the backslash pass only.
        If Left(sVal, 1) = """" Then
            unescQuote = Replace(Mid(sVal, 2, Len(sVal) - 2), "\""", """")
        Else
            unescQuote = sVal
        End If
    End Function

    ''' <summary>
    ''' Fills oDic from the inner text of a JSON object. Each pass skips blanks and reads a key,
    ''' either quoted via divNext or up to the next colon. It then skips blanks and the colon, cuts
    ''' out the value according to its first character, and moves past the next comma. Because
    ''' values are assigned by index, a repeated key keeps its last value. For example, a:1, "b":[2]
    ''' stores "1" under a and an array under b.
    ''' </summary>
    Private Sub setDic(ByVal oDic As Object, ByVal sVal As String)
        Dim sNext As String
        Dim sVar As String
        Dim vItm As Object
        Dim i, lPos As Long
        i = 1
        Do While i <= Len(sVal)
            Do While i <= Len(sVal) And (Mid(sVal, i, 1) = " " Or Mid(sVal, i, 1) = vbTab)
                i = i + 1
            Loop
            If Mid(sVal, i, 1) = """" Then
                sVar = divNext(Mid(sVal, i), """", """")
            Else
                lPos = InStr(i, sVal, ":", vbTextCompare)
                ' An unquoted key is everything before the next colon, including any blanks before
                ' that colon.
                sVar = Mid(sVal, i, lPos - i)
            End If
            i = i + Len(sVar)
            Do While i <= Len(sVal) And (Mid(sVal, i, 1) = " " Or Mid(sVal, i, 1) = vbTab)
                i = i + 1
            Loop
            i = i + 1 ' :を読み飛ばし
            Do While i <= Len(sVal) And (Mid(sVal, i, 1) = " " Or Mid(sVal, i, 1) = vbTab)
                i = i + 1
            Loop
            If Mid(sVal, i, 1) = "[" Then
                sNext = divNext(Mid(sVal, i), "[", "]")
            ElseIf Mid(sVal, i, 1) = "{" Then
                sNext = divNext(Mid(sVal, i), "{", "}")
            ElseIf Mid(sVal, i, 1) = """" Then
                sNext = divNext(Mid(sVal, i), """", """")
            Else
                ' A bare value ends at the next comma, or at the end of the text for the last
                ' member.
                lPos = InStr(i, sVal, ",", vbTextCompare)
                If lPos > 0 Then
                    sNext = Mid(sVal, i, lPos - i)
                Else
                    sNext = Mid(sVal, i)
                End If
            End If
            i = i + Len(sNext)
            ' Blanks after a value are skipped by running to the comma. If there is no comma, i
            ' passes the end and the outer loop stops.
            Do While i <= Len(sVal) And Mid(sVal, i, 1) <> ","
                i = i + 1
            Loop
            If Mid(sVal, i, 1) = "," Then
                i = i + 1
            End If
            lPos = 1
            ' Both branches parse the member text the same way, with a fresh position of 1, and
            ' store it under the unescaped key.
            If isJSONObj(sNext) Then
                vItm = fromJSONwk(sNext, lPos)
                oDic(unescQuote(sVar)) = vItm
            Else
                vItm = fromJSONwk(sNext, lPos)
                oDic(unescQuote(sVar)) = vItm
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Splits the inner text of a JSON array into items. Nested objects and arrays go through
    ''' fromJSONwk, while strings and bare tokens go through unescQuote, so numbers come back as
    ''' strings. vRes starts with one slot and grows by one per item, so "1, \"x\"" gives {"1",
    ''' "x"}, while empty text returns one slot holding Nothing.
    ''' </summary>
    Private Function setArray(ByVal sVal As String) As Object()
        Dim i, j As Long
        Dim ub As Long
        Dim sNext As String
        Dim vItm As Object
        Dim vRes(0) As Object
        i = 1
        ub = UBound(vRes)
        Do While i <= Len(sVal)
            Do While i <= Len(sVal) And (Mid(sVal, i, 1) = " " Or Mid(sVal, i, 1) = vbTab)
                i = i + 1
            Loop
            If Mid(sVal, i, 1) = "{" Then ' Dictionary
                sNext = divNext(Mid(sVal, i), "{", "}")
                j = 1
                vItm = fromJSONwk(sNext, j)
            ElseIf Mid(sVal, i, 1) = "[" Then ' Array
                sNext = divNext(Mid(sVal, i), "[", "]")
                j = 1
                vItm = fromJSONwk(sNext, j)
            ElseIf Mid(sVal, i, 1) = """" Then ' String
                sNext = divNext(Mid(sVal, i), """", """")
                vItm = unescQuote(sNext)
            Else
                j = InStr(i, sVal, ",", vbTextCompare)
                If j > 0 Then
                    sNext = Mid(sVal, i, j - i)
                Else
                    sNext = Mid(sVal, i)
                End If
                vItm = unescQuote(sNext)
            End If
            i = i + Len(sNext)
            Do While i <= Len(sVal) And (Mid(sVal, i, 1) = " " Or Mid(sVal, i, 1) = vbTab)
                i = i + 1
            Loop
            ' Steps over the character after the item and its trailing blanks, which is the
            ' separating comma in well-formed input.
            i = i + 1

            ReDim Preserve vRes(ub)
            vRes(ub) = vItm
            ub = ub + 1
        Loop
        setArray = vRes
    End Function

    Public Function escapeJS(ByVal sObj As String) As String
        initGoScr()
        ' The result follows JScript encodeURIComponent, which writes non-ASCII characters as
        ' UTF-8 percent escapes; unescapeJS reverses it with decodeURIComponent.
        escapeJS = goScr.CodeObject.encodeURIComponent(sObj)
    End Function

    Public Function unescapeJS(ByVal sObj As String) As String
        initGoScr()
        unescapeJS = goScr.CodeObject.decodeURIComponent(sObj)
    End Function

    Private Function getFileBinaryCont(ByVal sName As String) As Byte() 'バイナリファイルの読込
        Dim oFStream As System.IO.FileStream
        Dim baRet() As Byte
        oFStream = New System.IO.FileStream(sName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        ' The array is sized from the stream length and filled by a single Read call.
        ReDim baRet(oFStream.Length - 1)
        oFStream.Read(baRet, 0, baRet.Length)
        oFStream.Close()
        getFileBinaryCont = baRet
    End Function

    ''' <summary>
    ''' Builds a string of n characters drawn from the 62-character table. n lies between iMin and
    ''' iMax, or equals iMin exactly when iMax is not above it. For example, rndStr(5, 15) gives 5
    ''' to 15 characters, because CInt rounds Rnd()*10 to 0 through 10.
    ''' </summary>
    Private Function rndStr(ByVal iMin As Long, ByVal iMax As Long) As String
        Dim sTrl As String
        Dim retStr As String
        Dim i As Long
        Dim n As Long
        sTrl = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
        retStr = ""
        If iMax <= iMin Then
            n = iMin
        Else
            n = iMin + CInt(Rnd() * (iMax - iMin))
        End If
        For i = 1 To n
            retStr = retStr & Mid(sTrl, Int(Rnd() * Len(sTrl)) + 1, 1)
        Next
        rndStr = retStr
    End Function

    ''' <summary>
    ''' Grows baDest in place through ByRef and copies baSrc onto its end, returning the new length.
    ''' For example, 3 bytes plus 2 gives length 5, with the new bytes at indices 3 and 4.
    ''' </summary>
    Private Function appendBytes(ByRef baDest() As Byte, ByRef baSrc() As Byte) As Long
        Dim icou As Long
        Dim i As Long
        icou = baDest.Length
        ReDim Preserve baDest(icou + baSrc.Length - 1)
        For i = 0 To baSrc.Length - 1
            baDest(icou + i) = baSrc(i)
        Next i

        appendBytes = icou + baSrc.Length
    End Function

    ''' <summary>
    ''' Builds a multipart/form-data body by hand. It writes one text part per oDicPrm entry,
    ''' including the reserved _prm, _method and _notHtml fields, then one file part per oDicFile
    ''' entry whose value is a local path, then the closing boundary. The reply text is returned
    ''' only for status OK.
    ''' </summary>
    Public Function callFuncRaw(ByVal sFunc As String, ByVal oDicPrm As Object, ByVal oDicFile As Object) As String
        Dim baCrLf() As Byte
        Dim baPrm() As Byte
        Dim baTmp() As Byte
        Dim sRes As String
        ' GetEncoding(0) is the system default code page, which is used for the part headers, the
        ' field values and the file names.
        Dim oEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
        Dim oRReader As StreamReader
        Dim sKey As Object
        Dim oWReq As HttpWebRequest
        Dim oWStream As Stream
        Dim oWRes As HttpWebResponse
        Dim oRStream As Stream
        Dim sResp As String
        Dim sBond As String

        ' The random middle part makes it unlikely that field values or file bytes contain the
        ' boundary line.
        sBond = "RandomValue_" & rndStr(5, 15) & "_byElvaTra"
        If oDicPrm Is Nothing Then
            oDicPrm = CreateObject("Scripting.Dictionary", "")
        End If
        ' Scripting.Dictionary.Add raises an error on a duplicate key, so the caller's dictionary
        ' must not already hold these reserved names.
        With oDicPrm
            ' 予約語設定
            .add("_prm", "_RAW_")
            .add("_method", sFunc)
            .add("_notHtml", 1)
        End With
        sRes = ""
        For Each sKey In oDicPrm.Keys
            sRes = sRes & ("--" & sBond & vbCrLf & _
                           "Content-Disposition: form-data; name=""" & sKey & """" & vbCrLf & _
                           vbCrLf & _
                           oDicPrm.Item(sKey) & vbCrLf)
        Next

        baPrm = oEnc.GetBytes(sRes)
        If Not oDicFile Is Nothing Then
            ' ファイル情報
            baCrLf = oEnc.GetBytes(vbCrLf)
            For Each sKey In oDicFile.Keys
                Dim sFile As String
                ' The same value is used as the path read from disk and as the filename sent in
                ' the part header.
                sFile = oDicFile.Item(sKey)
                sRes = ("--" & sBond & vbCrLf & _
                    "Content-Disposition: form-data; name=""" & sKey & """; filename=""" & sFile & """" & vbCrLf & _
                    vbCrLf)
                baTmp = oEnc.GetBytes(sRes)
                appendBytes(baPrm, baTmp)
                baTmp = getFileBinaryCont(sFile)
                appendBytes(baPrm, baTmp)
                appendBytes(baPrm, baCrLf)
            Next
        End If
        If baPrm.Length > 0 Then
            sRes = "--" & sBond & "--" & vbCrLf
            baTmp = oEnc.GetBytes(sRes)
            appendBytes(baPrm, baTmp)
        Else
            Err.Raise(CstErrNoneParam, "callFuncRaw", "NO PARAMTER OR FILES SET")
            Return Nothing
        End If
        oWReq = WebRequest.Create(gsUrl)
        oWReq.Method = "POST"
        oWReq.ContentType = "multipart/form-data; boundary=" & sBond
        oWReq.ContentLength = baPrm.Length
        oWStream = oWReq.GetRequestStream
        oWStream.Write(baPrm, 0, baPrm.Length)
        oWStream.Close()
        ' A non-success status arrives as a WebException; its response is kept so the error body
        ' can be raised as 10002 below. Exceptions without a response, such as connection
        ' failures, propagate.
        Try
            oWRes = oWReq.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            oWRes = ex.Response
        End Try
        oRStream = oWRes.GetResponseStream
        oRReader = New StreamReader(oRStream)
        sResp = oRReader.ReadToEnd()
        oRReader.Close()
        ' Only 200 OK counts as success; any other status raises 10002 with the body text as the
        ' description.
        If oWRes.StatusCode = HttpStatusCode.OK Then
            callFuncRaw = sResp
        Else
            Err.Raise(CstErrCGIError, "callFuncRaw", "Error:" & sResp)
            Return Nothing
        End If

    End Function

End Class
