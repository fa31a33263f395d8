' Supports driving a browser through recorded steps. Two event callbacks update shared state about
' the browser object and its navigation, and a search routine finds the live page element that
' matches one recorded step. PlayIeOleEvt_NavigateComplete2 and PlayIeOleEvt_OnQuit change
' PlayIeOleObj, PlayDownload, PlayBeforTic and PlayPauseFlg only while holding LockObj, so the two
' cannot interleave. SearchElement first limits the search to one named form or the whole
' document, then tries tag-specific rules from strict to loose, and then recurses into each
' frame's document. PlayUrlCheck decides whether two URLs count as the same page.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports mshtml
Imports Microsoft.VisualBasic.FileIO.FileSystem
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when the URLs are identical. Otherwise, when ttlFlg is False or the two titles
    ''' are equal, it returns True if either URL is a prefix of the other once the query is cut from
    ''' url1. When ttlFlg is True and the titles differ, only exact URL equality counts.
    ''' </summary>
    Private Function PlayUrlCheck(ByVal ttl1 As String, ByVal ttl2 As String, ByVal url1 As String, ByVal url2 As String, ByVal ttlFlg As Boolean) As Boolean
        'URLが完全一致する時は、おっけー
        If url1 = url2 Then
            Return True
        End If

        'titleまたはURLがひとつめのURLにパラメータがついたものである場合、おっけー
        If ttlFlg = False Or ttl1 = ttl2 Then
            ' Only url1 loses its query; url2 is used as given. Because ind must be greater than
            ' zero, a "?" in the first position is kept.
            Dim ind As Integer = url1.IndexOf("?")
            If ind > 0 Then
                url1 = url1.Substring(0, ind)
            End If
            If url2.IndexOf(url1) = 0 Or url1.IndexOf(url2) = 0 Then
                Return True
            End If
        End If

        ' Reached when the URLs differ and the title check is on with differing titles, or when
        ' neither URL is a prefix of the other.
        Return False
    End Function

    Public Sub PlayIeOleEvt_NavigateComplete2(ByVal pDisp As Object, ByRef URL As Object)
        '------------------------------------------------------------------
        'INTERFACE      :Sub PlayIeOleEvt_NavigateComplete2(pDisp, URL)
        '               :	In	:IDispatch		pDisp	ここのサブでは使用しない
        '               :	In	:VARIANT		URL		ここのサブでは使用しない
        '               :	Out	:
        '               :	Return	:なし
        'FUNCTION	   :WebRecオブジェクトのNavigateCompleateイベントコールバック
        'NOTE		   :ページ遷移が完了した場合はここに遷移する
        '				:URL遷移完了をログに記録する
        '------------------------------------------------------------------
        Dim st As New StackTrace(False)
        ' Frame 0 is this method itself, so the class and method names passed to SystemError name
        ' this callback without hard-coding them.
        Dim ClassName As String = st.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim MethodName As String = st.GetFrame(0).GetMethod.Name

        Try
            ' LockObj is also taken by PlayIeOleEvt_OnQuit, so PlayIeOleObj cannot be closed and
            ' set to Nothing between the null check and the HWND read.
            SyncLock LockObj
                If PlayIeOleObj IsNot Nothing Then
                    ' The window handle of the current browser object goes to GetFrontIeObj. This
                    ' is skipped once OnQuit has cleared PlayIeOleObj.
                    GetFrontIeObj(PlayIeOleObj.IeObj.HWND)
                End If
                ' DateTime ticks are 100 nanoseconds, so dividing by 10000 gives milliseconds. One
                ' second, which is 10,000,000 ticks, becomes 1000.
                PlayBeforTic = Now.Ticks / 10000
                ' A finished navigation clears the download flag. OnQuit clears the same flag.
                PlayDownload = False
            End SyncLock
        Catch ex As Exception
            SystemError(ClassName & "." & MethodName, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the browser object quits. It releases that object and resets the pause and
    ''' download flags, all under the same lock as the navigation callback.
    ''' </summary>
    Public Sub PlayIeOleEvt_OnQuit()
        '------------------------------------------------------------------
        'INTERFACE      :Sub PlayIeOleEvt_OnQuit()
        '               :	In	:なし
        '               :	Out	:
        '               :	Return	:なし
        'FUNCTION	   :WebRecオブジェクトの終了処理コールバック
        'NOTE		   :WebReccオブジェクトの終了処理通知を行う
        '				:
        '------------------------------------------------------------------
        Dim st As New StackTrace(False)
        Dim ClassName As String = st.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim MethodName As String = st.GetFrame(0).GetMethod.Name

        Try
            SyncLock LockObj
                If PlayIeOleObj IsNot Nothing Then
                    ' The object is closed first and then set to Nothing. Later callbacks see
                    ' Nothing and skip their work on it.
                    PlayIeOleObj.Close(False)
                    PlayIeOleObj = Nothing
                End If
                ' Clearing the pause flag here means a quit during a pause does not leave the
                ' pause set.
                PlayPauseFlg = False
                PlayDownload = False
            End SyncLock
        Catch ex As Exception
            SystemError(ClassName & "." & MethodName, ex, False)
        End Try
    End Sub

#Region "Search Element"
    ''' <summary>
    ''' strVal holds the recorded step. (4) is the form name or FORM_NONE, (5) is the tag name, (10)
    ''' is the recorded outerHTML, (11) is the recorded text, and (12) is the frame target text.
    ''' Returns the first match, else the form that was searched, else Nothing (also for the document,
    ''' which is no element, so that the caller navigates to (12) after TimeoutTimer).
    ''' </summary>
    Private Function SearchElement(ByVal strVal As String(), ByVal spDoc As mshtml.IHTMLDocument2) As IHTMLElement
        Dim k As Integer
        Dim col As Object = Nothing
        Dim spForm As HTMLFormElement
        Dim j As Integer
        Dim strName As String
        Dim formId As String
        Dim drtFlg As Integer
        Dim strTxtFix As String
        Dim strTxt As String
        Dim strTxtTitleFix As String
        Dim strTxtTitle As String
        Dim strTxtTitles As String
        Dim strUrlFix As String
        Dim strUrl As String
        Dim strAltFix As String
        Dim strAlt As String

        Try

            Dim xObj As Object = Nothing
            Dim xObjCol As Object = Nothing
            'まずはtitle以外のみで探す
            If strVal(4) = FORM_NONE Then
                ' With no form recorded, the element search covers every element of this document.
                xObj = spDoc
                xObjCol = spDoc.all
            Else
                'Formリストもってくる
                col = spDoc.forms
                ' Forms are checked in document order and the first match wins. If no form
                ' matches, xObj stays Nothing, the tag-specific search is skipped, and only the
                ' frames are searched.
                For j = 0 To col.length - 1
                    strName = ""
                    spForm = col.item(j)
                    ' Reading the name is wrapped in its own Try. A form whose name cannot be read
                    ' keeps "" and can still match by id.
                    Try
                        If Not spForm.name Is Nothing Then
                            strName = spForm.name
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        formId = ""
                        If Not spForm.id Is Nothing Then
                            formId = spForm.id
                        End If
                        ' The id stands in for the name only when the name is empty, so a form
                        ' with both is matched by its name alone.
                        If strName = "" AndAlso formId <> "" Then
                            strName = formId
                        End If
                    Catch ex As Exception
                    End Try

                    'フォーム名が一緒の場合
                    If strVal(4) = strName Then
                        xObj = spForm
                        xObjCol = spForm.all
                        Exit For
                    End If
                Next
            End If
            'フォームが見つかったとき・・・フォーム内のエレメントをさがす。
            'フォームない全部から探す場合、
            '   aタグ
            '		form内　１）href　２）outerText　で探す
            '		form外　３）href or name
            '   input,button,select,textareaタグ
            '		form内　１）name　２）typeが　３）title or Alt　４）form_index
            '		form外　
            '   frame,iframeタグ　5)Framesを再帰コールして探す
            '
            If xObj IsNot Nothing Then

                ' Anchors are tried with four rules in order. The first is the whole opening tag.
                ' The second is href plus text, alt or title. The third is text, alt or title
                ' alone. The fourth is href alone.
                If strVal(5).ToLower = "a" Then
                    ' When a pass runs without error, the second pass repeats the same search with
                    ' no change. It only differs after the Catch below has widened the collection
                    ' to the whole document.
                    For drtFlg = 1 To 2
                        Try
                            '		form内　１）href　２）outerText　で探す
                            For k = 0 To xObjCol.length - 1
                                Dim obj As IHTMLElement = xObjCol.item(k)
                                If obj.tagName.ToString.ToLower = strVal(5).ToLower Then
                                    ' The opening tag is the text before the first ">". The two
                                    ' are compared only when that ">" sits at the same index, and
                                    ' the comparison ignores case. For example, <a href="x.htm">
                                    ' matches <A HREF="x.htm"> but not <a href="x.htm" id=1>.
                                    Dim ta As Integer = obj.outerHTML.IndexOf(">")
                                    Dim tb As Integer = strVal(10).IndexOf(">")
                                    If ta >= 0 And ta = tb Then
                                        If obj.outerHTML.Substring(0, ta).ToLower = strVal(10).Substring(0, tb).ToLower Then
                                            Return obj
                                        End If
                                    End If
                                End If
                            Next k
                            '		form内　１）href　２）outerText　で探す
                            For k = 0 To xObjCol.length - 1
                                Dim obj As IHTMLElement = xObjCol.item(k)
                                If obj.tagName.ToString.ToLower = strVal(5).ToLower Then
                                    strTxtFix = ""
                                    If Not obj.outerText Is Nothing Then
                                        strTxtFix = obj.outerText
                                    End If
                                    ' Line breaks are removed from the live text only. strVal(11)
                                    ' is compared as stored.
                                    strTxtFix = strTxtFix.Replace(vbCr, "")
                                    strTxtFix = strTxtFix.Replace(vbLf, "")
                                    strUrlFix = GetOneUrl(obj.outerHTML, "a", "href")
                                    strUrl = GetOneUrl(strVal(10), "a", "href")
                                    ' When the recorded anchor has no href, both sides fall back
                                    ' to the name attribute. The live href is then ignored.
                                    If strUrl = "" Then
                                        strUrlFix = GetOneUrl(obj.outerHTML, "a", "name")
                                        strUrl = GetOneUrl(strVal(10), "a", "name")
                                    End If
                                    strAltFix = GetOneUrl(obj.outerHTML, "a", "alt")
                                    strAlt = GetOneUrl(strVal(10), "a", "alt")
                                    strTxtTitleFix = GetOneUrl(obj.outerHTML, "a", "title")
                                    strTxtTitles = GetOneUrl(strVal(10), "a", "title")
                                    ' The href or name must match exactly, and one more trait must
                                    ' also match. That trait is the text, or a non-empty alt, or a
                                    ' non-empty title. Empty alt and title values on both sides do
                                    ' not count as a match.
                                    If strUrlFix = strUrl And _
                                        (strTxtFix = strVal(11) Or _
                                        (strAltFix <> "" And strAltFix = strAlt) Or _
                                         (strTxtTitleFix <> "" And strTxtTitleFix = strTxtTitles)) Then
                                        Return obj
                                    End If
                                End If
                            Next k
                            '		form内　１）href　２）outerText　で探す
                            For k = 0 To xObjCol.length - 1
                                Dim obj As IHTMLElement = xObjCol.item(k)
                                If obj.tagName.ToString.ToLower = strVal(5).ToLower Then
                                    strTxt = ""
                                    If Not obj.outerText Is Nothing Then
                                        strTxt = obj.outerText
                                    End If
                                    strTxt = strTxt.Replace(vbCr, "")
                                    strTxt = strTxt.Replace(vbLf, "")
                                    strAlt = GetOneUrl(obj.outerHTML, "a", "alt")
                                    strAltFix = GetOneUrl(strVal(10), "a", "alt")
                                    strTxtTitle = GetOneUrl(obj.outerHTML, "a", "title")
                                    strTxtTitleFix = GetOneUrl(strVal(10), "a", "title")
                                    ' This rule drops the URL test. Any one non-empty text, alt or
                                    ' title equal to the recorded one is enough.
                                    If (strTxt <> "" And strTxt = strVal(11)) Or _
                                        (strAlt <> "" And strAlt = strAltFix) Or _
                                        (strTxtTitle <> "" And strTxtTitle = strTxtTitleFix) Then
                                        Return obj
                                    End If
                                End If
                            Next k
                            '		form内　１）href　２）outerText　で探す
                            For k = 0 To xObjCol.length - 1
                                Dim obj As IHTMLElement = xObjCol.item(k)
                                If obj.tagName.ToString.ToLower = strVal(5).ToLower Then
                                    strUrlFix = GetOneUrl(obj.outerHTML, "a", "href")
                                    strUrl = GetOneUrl(strVal(10), "a", "href")
                                    If strUrl = "" Then
                                        strUrlFix = GetOneUrl(obj.outerHTML, "a", "name")
                                        strUrl = GetOneUrl(strVal(10), "a", "name")
                                    End If
                                    ' This is the loosest anchor rule: the href, or the name when
                                    ' the recorded href is empty, must be equal and nothing else
                                    ' is checked.
                                    If strUrlFix = strUrl Then
                                        Return obj
                                    End If
                                End If
                            Next k
                        Catch ex As Exception
                            SystemError("SearchElement", ex, False)
                            ' After an error, such as an element without the expected members, the
                            ' next pass searches every element in the document instead of the
                            ' chosen form.
                            xObj = spDoc
                            xObjCol = spDoc.all
                        End Try
                    Next drtFlg
                ElseIf strVal(5).ToLower = "input" Or strVal(5).ToLower = "button" Or strVal(5).ToLower = "select" Or strVal(5).ToLower = "textarea" Then
                    '   input,button,select,textareaタグ
                    '		form内　１）name　２）typeが　３）title or Alt　４）form_index
                    Dim retEle As Object = SearchFormElement(strVal, xObj)
                    ' If no form control is found, control falls through to the frame recursion
                    ' and the form fallback below.
                    If retEle IsNot Nothing Then
                        Return retEle
                    End If

                ElseIf strVal(5).ToLower = "frame" Or strVal(5).ToLower = "iframe" Then
                    '   frame,iframeタグ　５）Framesを再帰コールして探す
                    Dim xSrc As String = ""
                    ' The recorded src is read with the matching tag name, because the value comes
                    ' from the recorded outerHTML of a frame or an iframe.
                    If strVal(5).ToLower = "iframe" Then
                        xSrc = GetOneUrl(strVal(10), "iframe", "src")
                    Else
                        xSrc = GetOneUrl(strVal(10), "frame", "src")
                    End If
                    ' The query is cut off, then leading "." and "/" are stripped, so
                    ' "../f/top.htm?x=1" becomes "f/top.htm". This is matched as a substring of
                    ' the document URL. An empty result matches any document URL.
                    Dim ind As Integer = xSrc.IndexOf("?")
                    If ind >= 0 Then
                        xSrc = xSrc.Substring(0, ind)
                    End If
                    While xSrc.StartsWith(".") Or xSrc.StartsWith("/")
                        xSrc = xSrc.Substring(1)
                    End While

                    Try
                        ' This array holds candidate slots by priority. Slot 0 is submit, 1 is
                        ' button, 2 is text or password, 3 is any other input, and 4 is select or
                        ' textarea.
                        Dim retElement(4) As Object
                        ' The scan runs only when the document URL contains the cleaned src. Then
                        ' the whole document is scanned, even if a form was chosen above.
                        If spDoc.url.IndexOf(xSrc) >= 0 Then
                            xObj = spDoc
                            xObjCol = spDoc.all
                            For k = 0 To xObjCol.length - 1
                                Dim obj As IHTMLElement = xObjCol.item(k)
                                ' An anchor is returned as soon as its href, or its name when href
                                ' is empty, appears anywhere in the recorded frame target text
                                ' strVal(12).
                                If obj.tagName.ToString.ToLower = "a" Then
                                    Dim AHref As String = GetOneUrl(obj.outerHTML, "a", "href")
                                    If AHref = "" Then
                                        AHref = GetOneUrl(obj.outerHTML, "a", "name")
                                    End If
                                    If AHref <> "" Then
                                        If strVal(12).IndexOf(AHref) >= 0 Then
                                            Return obj
                                        End If
                                    End If
                                ElseIf obj.tagName.ToString.ToLower = "form" Then
                                    Dim strAction As String = GetOneUrl(obj.outerHTML, "form", "action")
                                    If strVal(12).IndexOf(strAction) >= 0 Then
                                        ' The scan runs over the form's own elements, which follow
                                        ' the form in the document's list.
                                        For j = k + 1 To k + xObjCol.item(k).all.length
                                            ' An index past the end of the list throws. The empty
                                            ' Catch below ends the whole frame-tag scan, and the
                                            ' search moves on to the frames.
                                            Dim eobj As Object = xObjCol.item(j)
                                            If eobj.tagName.ToString.ToLower = "input" Then
                                                ' A later control of the same kind overwrites the
                                                ' earlier one. The last submit, button or text field
                                                ' inside the form is therefore the one kept.
                                                Select Case eobj.type.ToLower
                                                    Case "submit"
                                                        retElement(0) = eobj
                                                    Case "button"
                                                        retElement(1) = eobj
                                                    Case "text"
                                                        retElement(2) = eobj
                                                    Case "password"
                                                        retElement(2) = eobj
                                                    Case Else
                                                        retElement(3) = eobj
                                                End Select
                                            ElseIf eobj.tagName.ToString.ToLower = "button" Then
                                                Select Case eobj.type.ToString.ToLower
                                                    Case "submit"
                                                        retElement(0) = eobj
                                                    Case "button"
                                                        retElement(1) = eobj
                                                End Select
                                            ElseIf eobj.tagName.ToString.ToLower = "select" Or eobj.tagName.ToString.ToLower = "textarea" Then
                                                retElement(4) = eobj
                                            End If
                                        Next j
                                        ' The first filled slot in priority order is returned. If
                                        ' all are empty, the scan moves on to later elements and
                                        ' forms.
                                        If retElement(0) IsNot Nothing Then
                                            Return retElement(0)
                                        ElseIf retElement(1) IsNot Nothing Then
                                            Return retElement(1)
                                        ElseIf retElement(2) IsNot Nothing Then
                                            Return retElement(2)
                                        ElseIf retElement(3) IsNot Nothing Then
                                            Return retElement(3)
                                        ElseIf retElement(4) IsNot Nothing Then
                                            Return retElement(4)
                                        End If
                                    End If
                                End If
                            Next k
                        End If
                    Catch ex As Exception

                    End Try
                End If

            End If

            'フレームをさがす

            col = spDoc.frames
            'Frame数がないときは、もともとのDocument
            k = col.length
            Dim f As Integer
            ' Each child frame is searched by calling this function again, which applies form
            ' selection, the tag rules and deeper frames at each level.
            For f = 0 To k - 1
                Try
                    Dim ret As Object
                    ' A frame whose document cannot be read throws. That frame is skipped and the
                    ' next one is tried.
                    ret = SearchElement(strVal, col.item(f).document)
                    ' Any non-Nothing result from a frame stops the search. This includes a form
                    ' returned as that frame's fallback, so it takes precedence over this level's
                    ' own fallback.
                    If ret IsNot Nothing Then
                        Return ret
                    End If
                Catch ex As Exception
                End Try
            Next f

            ' If no element matched, the form that was searched is returned as a fallback; the
            ' document is no element, so its conversion fails and Nothing is returned.
            If xObj IsNot Nothing Then
                Return xObj
            End If
        Catch ex As Exception
            '必要な情報がない場合は処理しない
        End Try

        ' Reached when nothing matched and no form was chosen, or after any error caught above.
        ' One such error is strVal having fewer than 13 entries.
        Return Nothing

    End Function
#End Region

End Class
