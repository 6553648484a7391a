Imports System.Net

Namespace Passwordstate
    Public Class Common

        Public Shared Function GetIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        ' AllowedIPRanges: comma-separated addresses and from-to ranges; empty allows every address.
        Public Shared Function IsIpAddressValid(ByVal ip As String) As Boolean
            Dim allowedIPRanges As String = HttpContext.Current.Session("AllowedIPRanges")
            ' VB string equality treats Nothing as empty, so a session with no AllowedIPRanges
            ' value also allows every address.
            If allowedIPRanges = "" Then Return True
            Dim key As String = SortKey(ip)
            For Each entry As String In allowedIPRanges.Split(","c)
                Dim bounds() As String = entry.Split("-"c)
                If SortKey(bounds(0)) <= key AndAlso key <= SortKey(bounds(bounds.Length - 1)) Then Return True
            Next
            Return False
        End Function

        Private Shared Function SortKey(ByVal ip As String) As String
            ' Padding each byte to three digits makes ordinal string order match numeric order.
            ' Trim allows spaces after commas, and an entry that is not an address makes Parse
            ' throw.
            Return String.Join(".", IPAddress.Parse(ip.Trim()).GetAddressBytes().Select(Function(b) b.ToString("000")))
        End Function

        Public Shared Sub AddDebugInfoData(ByVal type As String, ByVal details As String, ByVal severity As String)
            ' Dropping CR and turning LF into a space keeps each entry on one line, which the
            ' sign-in tests rely on when they count new log lines.
            IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~/App_Data/debug.log"),
                String.Join(vbTab, Date.Now.ToString("u"), severity, type, details.Replace(vbCr, "").Replace(vbLf, " ")) & vbLf)
        End Sub

    End Class
End Namespace
