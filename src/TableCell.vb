' Builds a TD element's markup by hand from an HtmlTableCell's properties. HTMLOutput appends each
' span, wrap, alignment, size, color and style attribute only when it is set, and returns one line
' ending in CRLF.
Imports System.Web.UI.HtmlControls

Public Class TableCell
    Inherits HtmlTableCell

    Public Sub New(ByVal InnerText As String)
        Me.InnerText = InnerText
    End Sub

    Public Function HTMLOutput() As String
        Dim strHTML As String
        ' The leading tabs indent the cell within the surrounding row markup.
        strHTML = "				<TD"
        ' Spans of 1 or less, including an unset span, are left out.
        If Me.ColSpan > 1 Then
            strHTML &= " COLSPAN=" & Me.ColSpan
        End If
        If Me.RowSpan > 1 Then
            strHTML &= " ROWSPAN=" & Me.RowSpan
        End If
        If Me.NoWrap Then
            strHTML &= " NOWRAP"
        End If
        ' Values are written unquoted; Align "center" with ColSpan 2 gives <TD COLSPAN=2
        ' ALIGN=center>.
        If Not IsNothing(Me.Align) AndAlso Me.Align.Length > 0 Then
            strHTML &= " ALIGN=" & Me.Align
        End If
        If Not IsNothing(Me.VAlign) AndAlso Me.VAlign.Length > 0 Then
            strHTML &= " VALIGN=" & Me.VAlign
        End If
        If Not IsNothing(Me.Width) AndAlso Me.Width.Length > 0 Then
            strHTML &= " WIDTH=" & Me.Width
        End If
        If Not IsNothing(Me.Height) AndAlso Me.Height.Length > 0 Then
            strHTML &= " HEIGHT=" & Me.Height
        End If
        If Not IsNothing(Me.BgColor) AndAlso Me.BgColor.Length > 0 Then
            strHTML &= " BGCOLOR=" & Me.BgColor
        End If
        If Me.Style.Count > 0 Then
            strHTML = strHTML & " STYLE="""
            ' Each style entry becomes "key: value; " inside one quoted STYLE attribute.
            For Each itm As String In Me.Style.Keys
                strHTML &= itm & ": " & Me.Style.Item(itm) & "; "
            Next
            strHTML &= """"
        End If
        strHTML = strHTML & ">" & Me.InnerText & "</TD>" & vbCrLf

        HTMLOutput = strHTML
    End Function

End Class
