Namespace Passwordstate

    Public Class Common

        Public Shared Function ReturnCSSStyling() As String

            Return "<style type=""text/css"">.title { font-weight: bold; } .line { border-top: 1px solid #999; } " +
                ".stLink2 { padding: 4px; background-color: #cde; } .stLink2_Disabled { padding: 4px; color: #999; }</style>"

        End Function

        ''' <summary>
        ''' A session that ASP.NET had to start anew has expired or never began: the browser is sent
        ''' to the start page, and the page goes no further.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(ByVal sPath As String)

            If HttpContext.Current.Session.IsNewSession = True Then
                HttpContext.Current.Response.Redirect("/?ReturnUrl=" + HttpUtility.UrlEncode(sPath), True)
            End If

        End Sub

    End Class

End Namespace
