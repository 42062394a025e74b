' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MimeKit.Text

Namespace Limilabs.Mail

    ''' <summary>Turns an HTML body into plain text (MimeKit's tokenizer does the parsing).</summary>
    Friend Module HtmlText

        Friend Function ToText(html As String) As String
            If String.IsNullOrEmpty(html) Then Return ""
            Dim sb As New StringBuilder()
            Dim hidden As Integer = 0   ' inside head/script/style/title
            Dim pre As Integer = 0
            Dim tokenizer As New HtmlTokenizer(New StringReader(html))
            tokenizer.DecodeCharacterReferences = True
            Dim token As HtmlToken = Nothing
            While tokenizer.ReadNextToken(token)
                If token.Kind = HtmlTokenKind.Tag Then
                    Dim tag = DirectCast(token, HtmlTagToken)
                    Select Case tag.Id
                        Case HtmlTagId.Head, HtmlTagId.Script, HtmlTagId.Style, HtmlTagId.Title
                            If tag.IsEndTag Then
                                hidden = Math.Max(0, hidden - 1)
                            ElseIf Not tag.IsEmptyElement Then
                                hidden += 1
                            End If
                        Case HtmlTagId.Body
                            hidden = 0   ' a missing </head> must not hide the body
                        Case HtmlTagId.Br
                            sb.Append(vbLf)
                        Case HtmlTagId.Pre
                            pre = If(tag.IsEndTag, Math.Max(0, pre - 1), pre + 1)
                            NewLine(sb)
                        Case HtmlTagId.P, HtmlTagId.Div, HtmlTagId.TR, HtmlTagId.LI, HtmlTagId.Table,
                             HtmlTagId.UL, HtmlTagId.OL, HtmlTagId.DL, HtmlTagId.DT, HtmlTagId.DD, HtmlTagId.HR,
                             HtmlTagId.BlockQuote, HtmlTagId.H1, HtmlTagId.H2, HtmlTagId.H3, HtmlTagId.H4,
                             HtmlTagId.H5, HtmlTagId.H6, HtmlTagId.Address, HtmlTagId.Center, HtmlTagId.Caption
                            NewLine(sb)
                        Case HtmlTagId.TD, HtmlTagId.TH
                            If Not tag.IsEndTag AndAlso sb.Length > 0 AndAlso sb(sb.Length - 1) <> vbLf(0) Then sb.Append(vbTab)
                    End Select
                ElseIf (token.Kind = HtmlTokenKind.Data OrElse token.Kind = HtmlTokenKind.CData) AndAlso hidden = 0 Then
                    Dim text As String = DirectCast(token, HtmlDataToken).Data.Replace(ChrW(&HA0), " "c)
                    If pre > 0 Then
                        sb.Append(text.Replace(vbCr, ""))
                    Else
                        text = Regex.Replace(text, "\s+", " ")
                        If sb.Length = 0 OrElse sb(sb.Length - 1) = vbLf(0) OrElse sb(sb.Length - 1) = " "c OrElse sb(sb.Length - 1) = vbTab(0) Then
                            text = text.TrimStart()
                        End If
                        sb.Append(text)
                    End If
                End If
            End While

            ' Trim every line, keep at most one empty line in a row, and use CRLF.
            Dim lines = sb.ToString().Split({vbLf(0)})
            Dim result As New StringBuilder()
            Dim empty As Integer = 0
            For Each line In lines
                Dim l As String = line.TrimEnd()
                If l.Trim() = "" Then
                    empty += 1
                    If empty > 1 OrElse result.Length = 0 Then Continue For
                Else
                    empty = 0
                End If
                result.Append(l).Append(vbCrLf)
            Next
            Return result.ToString().TrimEnd()
        End Function

        Private Sub NewLine(sb As StringBuilder)
            If sb.Length > 0 AndAlso sb(sb.Length - 1) <> vbLf(0) Then sb.Append(vbLf)
        End Sub

    End Module

End Namespace
