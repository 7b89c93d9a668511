' Stand-in for the host's helper library Mellaria.SAF.VB6Helper, which can't be had: VB6's Format
' as src/ uses it. Written from ../shared/design.md.

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        ''' <summary>
        ''' VB6's Format. Unlike .NET's custom formats, VB6 keeps a decimal point that no digit
        ''' placeholder follows, so Vb6Format(0, ".") is the culture's decimal separator.
        ''' </summary>
        Public Function Vb6Format(ByVal value As Object, ByVal format As String) As String
            Dim result As String = Strings.Format(value, format)
            Dim afterPoint As Integer = format.LastIndexOf("."c)
            If afterPoint >= 0 AndAlso format.IndexOfAny({"0"c, "#"c}, afterPoint) < 0 Then
                result &= Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            End If
            Return result
        End Function

    End Module

End Namespace
