' Accepts a link URI as openable only for http, https or mailto schemes.
Partial Public Class MyRichTextBox

    Private Shared Function IsOpenableLink(ByVal target As Uri) As Boolean
        ' Uri reports schemes in lowercase, so plain equality matches these constants.
        Return target.Scheme = Uri.UriSchemeHttp OrElse
            target.Scheme = Uri.UriSchemeHttps OrElse
            target.Scheme = Uri.UriSchemeMailto
    End Function

End Class
