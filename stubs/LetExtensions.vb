' Stand-in for the host framework: the let_ helpers that assign a plain value to a field or an attribute.
Imports System.Runtime.CompilerServices
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF

    Public Module LetExtensions

        <Extension()>
        Public Sub let_Field(ByVal obj As ISAFObject, ByVal pIndex As String, ByVal value As Object)
            obj.Field(pIndex) = value
        End Sub

        <Extension()>
        Public Sub let_Attributes(ByVal obj As ISAFObject, ByVal index As ISAFObjectAttributeEnum, ByVal value As Object)
            obj.Attributes(index) = value
        End Sub

    End Module

End Namespace
