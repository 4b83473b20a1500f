Namespace PRIRALIN
    Partial Public Module General

        ''' <summary>
        ''' Text to its UTF-8 bytes; k7cGePKGKe turns them back.
        ''' </summary>
        Friend Function xbYGTMeTPd(ByVal text As String) As Byte()
            Return System.Text.Encoding.UTF8.GetBytes(text)
        End Function

        Friend Function k7cGePKGKe(ByVal bytes As Byte()) As String
            Return System.Text.Encoding.UTF8.GetString(bytes)
        End Function

        ''' <summary>
        ''' Nothing and DBNull give ""; anything else its text.
        ''' </summary>
        Friend Function YiLxOZnLxs(ByVal o As Object) As String
            If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
            Return CStr(o)
        End Function

    End Module
End Namespace
