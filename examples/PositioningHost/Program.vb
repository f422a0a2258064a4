' A short host for the six business objects: it does the SAF host's part (see README.md). It makes
' a connection, gets each object by name, adds records through them and prints what was saved.
Imports Mellaria.SAF.SAFTypeLibNET

Module Program
    Private ReadOnly Connection As New SAFConnection()

    Private Function Open(name As String) As ISAFObject
        Return Connection.Parent.InitObject(name, "", "", "", SAFRecordSetType.DEFAULT)
    End Function

    ''' <summary>Saves the pending record when it is valid, else prints why not.</summary>
    Private Sub Save(obj As ISAFObject)
        If obj.IsValid Then
            obj.Update()
        Else
            Console.WriteLine(obj.SAFType & " not saved: " & CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
            obj.CancelUpdate()
        End If
    End Sub

    Sub Main()
        Dim category As ISAFObject = Open("DRPositionCat")
        category.AddNew()
        category.Field("CODE") = "SHELF"
        category.Field("NAME") = "Shelves"
        Save(category)

        Dim position As ISAFObject = Open("DRPosition")
        position.AddNew()
        position.Field("CODE") = "A-01"
        position.Field("IDDRPOSITIONCAT") = category.Field("ID")
        Save(position)

        Dim package As ISAFObject = Open("DRPackage")
        package.AddNew()
        package.Field("CODE") = "BOX-1"
        Save(package)
        Dim article As ISAFObject = CType(package.Field("DRPACKAGEART"), ISAFObject)
        article.AddNew()
        article.Field("QUANTITY") = 12
        Save(article)

        Dim document As ISAFObject = Open("DOPosition")
        document.AddNew()
        Save(document)
        Dim row As ISAFObject = CType(document.Field("DOPOSITIONROW"), ISAFObject)
        row.AddNew()
        row.Field("IDDRPACKAGE") = package.Field("ID")
        row.Field("IDINPOSITION") = position.Field("ID")
        row.Field("QUANTITY") = 1
        Save(row)

        Console.WriteLine("Document " & CStr(document.Field("SOURCEDOCNO")))
        Console.WriteLine("Row " & CStr(row.Field("ID")) & ": package " & CStr(CType(row.Field("DRPACKAGE"), ISAFObject).Field("CODE")) &
                          ", position " & CStr(CType(row.Field("INPOSITION"), ISAFObject).Field("CODE")) & ", quantity " & CStr(row.Field("QUANTITY")))
    End Sub
End Module
