Namespace BatchUpdater4ActAddin
    Partial Public Module General

        ''' <summary>
        ''' Text to its UTF-8 bytes; hgylbyjhCg turns them back.
        ''' </summary>
        Friend Function glLl6D1yGO(ByVal text As String) As Byte()
            Return System.Text.Encoding.UTF8.GetBytes(text)
        End Function

        Friend Function hgylbyjhCg(ByVal bytes As Byte()) As String
            Return System.Text.Encoding.UTF8.GetString(bytes)
        End Function

        ''' <summary>
        ''' Nothing and DBNull give the default; anything else its text.
        ''' </summary>
        Friend Function lPLWPspKQx(ByVal e As Object, Optional ByVal defaultValue As String = "") As String
            If e Is Nothing OrElse TypeOf e Is DBNull Then Return defaultValue
            Return CStr(e)
        End Function

    End Module
End Namespace
