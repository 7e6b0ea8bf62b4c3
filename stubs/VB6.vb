' Stand-in for Microsoft.VisualBasic.Compatibility.VB6.Format: the VB6 compatibility library is
' not to be had here. It hands on to Microsoft.VisualBasic.Strings.Format.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Microsoft.VisualBasic.Strings.Format(Expression, Style)
        End Function

    End Module

End Namespace
