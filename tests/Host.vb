' What the host does for the tests: a stand-in connection on an in-memory database, objects created
' through its registry, and a record saved the way the host saves one.
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET

Module Host

    Public Function Connect() As SAFConnect
        Return New SAFConnect(":memory:", GetType(Mellaria.SAF.SAFPersonnel.ERHoliday).Assembly)
    End Function

    ''' <summary>AddNew, the fields, IsValid, Update: "" or the error text, as the host shows it.</summary>
    Public Function Save(ByVal obj As ISAFObject, ByVal ParamArray pairs() As Object) As String
        obj.Init()
        obj.AddNew()
        For i As Integer = 0 To pairs.Length - 1 Step 2
            obj.Field(CStr(pairs(i))) = pairs(i + 1)
        Next
        If Not obj.IsValid Then Return CStr(obj.Attributes(37))
        If Not obj.Update() Then Return CStr(If(obj.IsValid, SAFDataObject.Engine(obj).Attributes(37), obj.Attributes(37)))
        Return ""
    End Function

End Module
