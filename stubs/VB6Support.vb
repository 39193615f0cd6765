' Stand-in for the VB6 compatibility library, which is not to be had here: only the Format that
' NSPR5030Main.vb calls, handed on to Microsoft.VisualBasic.Strings.Format.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function

    End Module

End Namespace
