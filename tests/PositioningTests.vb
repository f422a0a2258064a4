' Tests of the six business objects, driven as the host drives them: a New SAFConnection,
' Parent.InitObject(name, ...) and the ISAFObject members.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Xunit

''' <summary>
''' xUnit builds a new instance of this class for each Fact, so each test gets its own
''' SAFConnection, with its own tables, user options, audit modes and log.
''' </summary>
Public Class PositioningTests
    Private Const ErrorDescription As ISAFObjectAttributeEnum = ISAFObjectAttributeEnum.SAFErrorDescription
    Private ReadOnly Connection As New SAFConnection()

    ''' <summary>
    ''' Opens a business object by its name, with an empty query and order. A filter such as "ID=5"
    ''' narrows the object to the records that match it.
    ''' </summary>
    Private Function Open(name As String, Optional filter As String = "") As ISAFObject
        Return Connection.Parent.InitObject(name, "", filter, "", SAFRecordSetType.DEFAULT)
    End Function

    ''' <summary>Adds and saves one record on obj, with the given field, value pairs.</summary>
    Private Shared Function Add(obj As ISAFObject, ParamArray fieldValues() As Object) As ISAFObject
        ' Assert is used inside the helper, so a refused AddNew or Update fails the test at this
        ' point. The values are read in name, value pairs; an odd count makes fieldValues(i + 1)
        ' run past the end and throw.
        Assert.True(obj.AddNew())
        For i As Integer = 0 To fieldValues.Length - 1 Step 2
            obj.Field(CStr(fieldValues(i))) = fieldValues(i + 1)
        Next
        Assert.True(obj.Update())
        ' The same object is returned, so a call can be chained, as in Add(...).Field("ID").
        Return obj
    End Function

    Private Shared Function Link(obj As ISAFObject, name As String) As ISAFObject
        ' A link field holds the linked business object itself. CType throws InvalidCastException
        ' if the field holds anything else.
        Return CType(obj.Field(name), ISAFObject)
    End Function

    ''' <summary>Params that merge the positions with these IDs into the target.</summary>
    Private Function MergeParams(target As Object, ParamArray ids() As Object) As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        ' The IDs go into children ID/1, ID/2 and so on, and TargetID sits at the top level;
        ' ParamsValue's setter creates each node on the path. For example, MergeParams(7, 3, 4)
        ' gives ID/1 = 3, ID/2 = 4 and TargetID = 7, while MergeParams(7) sets only TargetID.
        Dim params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Connection.Parent.newISAFParams()
        For i As Integer = 0 To ids.Length - 1
            SAFServFunctions.ParamsValue(params, "ID", CStr(i + 1)) = ids(i)
        Next
        SAFServFunctions.ParamsValue(params, "TargetID") = target
        Return params
    End Function

    ''' <summary>A field of the record with that ID, as its table holds it now.</summary>
    Private Function Stored(name As String, id As Object, field As String) As Object
        ' Opens a separate object filtered on the ID, so the value comes from the table rather
        ' than from the object under test.
        Return Open(name, "ID=" & CStr(id)).Field(field)
    End Function

    <Fact>
    Public Sub PositionCategoryWithCodeSavesAndOneWithoutIsRefused()
        Dim category As ISAFObject = Add(Open("DRPositionCat"), "CODE", "SHELF")
        ' The new record has no CODE, so it is invalid. Setting CODE to DBNull keeps it invalid.
        ' CancelUpdate then drops the record, so a requery finds only SHELF.
        category.AddNew()
        Assert.False(category.IsValid)
        Assert.Equal("Code must have a value.", category.Attributes(ErrorDescription))
        category.Field("CODE") = DBNull.Value
        Assert.False(category.IsValid)
        category.CancelUpdate()
        Assert.True(category.Requery())
        Assert.Equal(1, category.Count)
        Assert.Equal("SHELF", category.Field("CODE"))
    End Sub

    <Fact>
    Public Sub PackageCodeIsRequiredAndUpdateStampsDXCodeAndFlags()
        Dim package As ISAFObject = Open("DRPackage")
        package.AddNew()
        Assert.False(package.IsValid)
        Assert.Equal("Code must have a value.", package.Attributes(ErrorDescription))
        package.Field("CODE") = "BOX"
        ' Update is expected to bring 511 down to 255 and to fill the emptied DXCODE as
        ' "DRPackage-" plus the ID; 511 and 255 agree with keeping the low eight bits.
        package.Field("SYS_FLAGS") = 511
        package.Field("DXCODE") = DBNull.Value
        Assert.True(package.IsValid)
        Assert.True(package.Update())
        Assert.Equal("DRPackage-" & CStr(package.Field("ID")), Stored("DRPackage", package.Field("ID"), "DXCODE"))
        Assert.Equal(255, package.Field("SYS_FLAGS"))
    End Sub

    <Fact>
    Public Sub PositionUpdateStampsDXCodeTimeAndFlags()
        ' The time is taken before the record is added, so the stamped TS must be at or after it.
        Dim before As Date = Now
        Dim position As ISAFObject = Add(Open("DRPosition"), "CODE", "A-01", "DXCODE", DBNull.Value, "SYS_FLAGS", 261)
        Dim dxCode As String = "DRPosition-" & CStr(position.Field("ID"))
        Assert.Equal(dxCode, Stored("DRPosition", position.Field("ID"), "DXCODE"))
        ' 261 is 256 + 5, so the expected 5 again agrees with keeping the low eight bits of
        ' SYS_FLAGS.
        Assert.Equal(5, position.Field("SYS_FLAGS"))
        Assert.True(CDate(position.Field("TS")) >= before)

        position.Field("NAME") = "Aisle A"
        Assert.True(position.Update())
        Assert.Equal(dxCode, position.Field("DXCODE"))
        ' Until this user option is set, a later Update leaves DXCODE as it was. Once it is True,
        ' the stored DXCODE is expected to become the record's CODE, "A-01".
        Connection.UserOptions("GDocument/UpdateRegisterXML") = True
        position.Field("NAME") = "Aisle B"
        Assert.True(position.Update())
        Assert.Equal("A-01", Stored("DRPosition", position.Field("ID"), "DXCODE"))
    End Sub

    <Fact>
    Public Sub PositionWithACodeAlreadyUsedIsNotSaved()
        Add(Open("DRPosition"), "CODE", "A-01")
        Dim second As ISAFObject = Open("DRPosition")
        second.AddNew()
        second.Field("CODE") = "A-01"
        ' The clash is reported by Update itself: it returns False, and the error text holds the
        ' field and value in the form that CheckUniqueFields builds ("CODE 'A-01'"). The record is
        ' not stored, so the table still holds one position.
        Assert.False(second.Update())
        Assert.Contains("CODE 'A-01'", CStr(second.Attributes(ErrorDescription)))
        Assert.False(second.IsValid)
        Assert.Equal(1, Open("DRPosition").Count)
    End Sub

    <Fact>
    Public Sub AggregateRecordsMergesPositionsIntoTheTarget()
        Dim positions As ISAFObject = Open("DRPosition")
        Dim first As Object = Add(positions, "CODE", "A").Field("ID")
        Dim second As Object = Add(positions, "CODE", "B").Field("ID")
        Dim target As Object = Add(positions, "CODE", "T").Field("ID")
        ' A single row refers to both merged positions, once through each column, so the merge
        ' must repoint both columns to the target.
        Dim row As Object = Add(Open("DOPositionRow"), "IDINPOSITION", first, "IDOUTPOSITION", second).Field("ID")

        Assert.True(CBool(positions.Execute("AggregateRecords", MergeParams(target, first, second))))
        Assert.Equal(target, Stored("DOPositionRow", row, "IDINPOSITION"))
        Assert.Equal(target, Stored("DOPositionRow", row, "IDOUTPOSITION"))
        ' Three positions existed, and two were merged away, which leaves only the target.
        Assert.Equal(1, Open("DRPosition").Count)
        ' No audit mode is set for DRPosition yet, so the merge writes nothing to the log.
        Assert.Empty(Connection.Log)

        Connection.AuditModes("DRPosition") = LogActionEnum.SAFD_LAD_CHPROP
        Dim other As Object = Add(positions, "CODE", "C").Field("ID")
        Assert.True(CBool(positions.Execute("AggregateRecords", MergeParams(target, other))))
        ' With CHPROP auditing, one merge gives exactly one log entry, and that entry ends with a
        ' tab and the target's code "T".
        Assert.EndsWith(vbTab & "T", Assert.Single(Connection.Log))
    End Sub

    <Fact>
    Public Sub AggregateRecordsSkipsZeroIdsAndFailsWithoutIds()
        Dim positions As ISAFObject = Open("DRPosition")
        Dim merged As Object = Add(positions, "CODE", "A").Field("ID")
        Dim target As Object = Add(positions, "CODE", "T").Field("ID")
        Connection.AuditModes("DRPosition") = LogActionEnum.SAFD_LAD_CHPROP

        ' With no IDs the call returns False, yet the one log entry shows that the audited attempt
        ' is still logged.
        Assert.False(CBool(positions.Execute("AggregateRecords", MergeParams(target))))
        Assert.Single(Connection.Log)
        ' The ID 0 is skipped rather than failing the call, so the real ID is still merged.
        Assert.True(CBool(positions.Execute("AggregateRecords", MergeParams(target, 0, merged))))
        Assert.Equal(1, Open("DRPosition").Count)
    End Sub

    <Fact>
    Public Sub ArticleAddedThroughItsPackageBelongsToIt()
        Dim packages As ISAFObject = Open("DRPackage")
        ' The package OTHER gets its own article (EAN 100), so the final count shows that the link
        ' lists only BOX's articles: 1, not 2.
        Add(packages, "CODE", "OTHER")
        Add(Link(packages, "DRPACKAGEART"), "EAN", "100")
        Dim package As ISAFObject = Add(packages, "CODE", "BOX")
        ' An article added through a package's DRPACKAGEART link is expected to take that
        ' package's ID in IDDRPACKAGE.
        Dim article As ISAFObject = Add(Link(package, "DRPACKAGEART"), "EAN", "200")
        Assert.Equal(package.Field("ID"), article.Field("IDDRPACKAGE"))
        Assert.Equal("BOX", Link(article, "DRPACKAGE").Field("CODE"))
        Assert.True(package.Requery())
        ' After the requery the current record may have changed, so Find puts the object back on
        ' BOX before its link is counted.
        Assert.True(package.Find("CODE='BOX'"))
        Assert.Equal(1, Link(package, "DRPACKAGEART").Count)
    End Sub

    <Fact>
    Public Sub DocumentsAreNumberedFromThePreviousOne()
        Dim documents As ISAFObject = Open("DOPosition")
        ' With no earlier number, the first document gets "1". An explicit number is kept as
        ' given, and a DBNull or missing number is derived from the previous document. The
        ' trailing digits go up by one and keep their width: PO-0042 gives PO-0043, and PO-0099
        ' gives PO-0100.
        Assert.Equal("1", Add(documents).Field("SOURCEDOCNO"))
        Assert.Equal("PO-0042", Add(documents, "SOURCEDOCNO", "PO-0042").Field("SOURCEDOCNO"))
        Dim id As Object = Add(documents, "SOURCEDOCNO", DBNull.Value).Field("ID")
        Assert.Equal("PO-0043", Stored("DOPosition", id, "SOURCEDOCNO"))
        Add(documents, "SOURCEDOCNO", "PO-0099")
        id = Add(documents).Field("ID")
        Assert.Equal("PO-0100", Stored("DOPosition", id, "SOURCEDOCNO"))
    End Sub

    <Fact>
    Public Sub DocumentRowLinksReadTheirRecords()
        Dim positions As ISAFObject = Open("DRPosition")
        Dim inPosition As Object = Add(positions, "CODE", "IN").Field("ID")
        Dim outPosition As Object = Add(positions, "CODE", "OUT").Field("ID")
        Dim package As Object = Add(Open("DRPackage"), "CODE", "BOX").Field("ID")
        Dim document As ISAFObject = Add(Open("DOPosition"))
        ' A row added through the document's DOPOSITIONROW link takes the document's ID. Its
        ' INPOSITION, OUTPOSITION and DRPACKAGE links then read the records whose IDs were stored.
        Dim row As ISAFObject = Add(Link(document, "DOPOSITIONROW"), "IDINPOSITION", inPosition, "IDOUTPOSITION", outPosition, "IDDRPACKAGE", package)
        Assert.Equal(document.Field("ID"), row.Field("IDDOPOSITION"))
        Assert.Equal("IN", Link(row, "INPOSITION").Field("CODE"))
        Assert.Equal("OUT", Link(row, "OUTPOSITION").Field("CODE"))
        Assert.Equal("BOX", Link(row, "DRPACKAGE").Field("CODE"))
    End Sub

    <Fact>
    Public Sub DottedWritesReachTheLinkedRecords()
        Dim category As Object = Add(Open("DRPositionCat"), "CODE", "SHELF").Field("ID")
        Dim position As Object = Add(Open("DRPosition"), "CODE", "A-01", "IDDRPOSITIONCAT", category).Field("ID")
        Dim package As ISAFObject = Add(Open("DRPackage"), "CODE", "BOX")
        Dim article As Object = Add(Link(package, "DRPACKAGEART"), "EAN", "200").Field("ID")
        Dim document As ISAFObject = Add(Open("DOPosition"))
        ' Only one record of each kind exists, so each dotted write below can land on one record
        ' only.
        Dim row As Object = Add(Link(document, "DOPOSITIONROW"), "IDDRPACKAGE", package.Field("ID")).Field("ID")

        ' The columns of each row are: the object to open, the dotted LINK.FIELD to write, the
        ' value, and the table, ID and field where the value must then be stored.
        Dim writes As Object(,) = {
            {"DRPositionCat", "DRPOSITION.NAME", "Aisle", "DRPosition", position, "NAME"},
            {"DRPosition", "DRPOSITIONCAT.NAME", "Shelves", "DRPositionCat", category, "NAME"},
            {"DRPackage", "DRPACKAGEART.DESCRIPTION", "Screws", "DRPackageArt", article, "DESCRIPTION"},
            {"DRPackageArt", "DRPACKAGE.NAME", "Crate", "DRPackage", package.Field("ID"), "NAME"},
            {"DOPosition", "DOPOSITIONROW.BATCH", "B7", "DOPositionRow", row, "BATCH"},
            {"DOPositionRow", "DRPACKAGE.DXCODE", "X-9", "DRPackage", package.Field("ID"), "DXCODE"}}
        ' Each object is opened fresh and has one dotted field written. The value must reach the
        ' linked table through Update.
        For i As Integer = 0 To writes.GetUpperBound(0)
            Dim obj As ISAFObject = Open(CStr(writes(i, 0)))
            obj.Field(CStr(writes(i, 1))) = writes(i, 2)
            Assert.True(obj.Update())
            Assert.Equal(writes(i, 2), Stored(CStr(writes(i, 3)), writes(i, 4), CStr(writes(i, 5))))
        Next
    End Sub

    <Fact>
    Public Sub DeleteKeepsUsedPackagesAndTakesDocumentRows()
        Dim package As ISAFObject = Add(Open("DRPackage"), "CODE", "BOX")
        Add(Link(package, "DRPACKAGEART"), "EAN", "200")
        Dim document As ISAFObject = Add(Open("DOPosition"))
        Add(Link(document, "DOPOSITIONROW"), "IDDRPACKAGE", package.Field("ID"))

        ' While a document row uses the package, its Delete is refused, and the error names
        ' DOPositionRow.
        Assert.False(package.Delete())
        Assert.False(package.IsValid)
        Assert.Contains("DOPositionRow", CStr(package.Attributes(ErrorDescription)))
        Assert.Equal(1, Open("DRPackage").Count)

        ' Deleting the document takes its rows with it. That frees the package, whose delete then
        ' also removes its articles.
        Assert.True(document.Delete())
        Assert.Equal(0, Open("DOPosition").Count)
        Assert.Equal(0, Open("DOPositionRow").Count)
        Assert.True(package.Delete())
        Assert.Equal(0, Open("DRPackageArt").Count)
    End Sub

    <Fact>
    Public Sub BrowsingFiltersOrdersFindsAndReads()
        Dim categories As ISAFObject = Open("DRPositionCat")
        Add(categories, "CODE", "C1", "NAME", "b")
        Add(categories, "CODE", "C2", "NAME", "a")
        Add(categories, "CODE", "C3", "NAME", "c")
        ' The filter drops C2, and NAME DESC puts c (C3) before b (C1), so the first record is C3.
        categories.Filter = "CODE<>'C2'"
        categories.Order = "NAME DESC"
        Assert.True(categories.Requery())
        Assert.Equal(2, categories.Count)
        Assert.Equal("C3", categories.Field("CODE"))
        Assert.True(categories.Find("CODE='C1'"))
        ' The bookmark taken on C1 lets Move(0, mark) return to C1 after FirstRec. PrevRec then
        ' steps back to C3.
        Dim mark As Object = categories.Bookmark
        Assert.True(categories.FirstRec())
        Assert.True(categories.Move(0, mark))
        Assert.Equal("C1", categories.Field("CODE"))
        Assert.True(categories.PrevRec())
        ' C2 is filtered out, so Find fails and leaves the object at EOF.
        Assert.False(categories.Find("CODE='C2'"))
        Assert.True(categories.EOF)
        ' GetRows gives a two-dimensional array with the field index first and the row index
        ' second. rows(0, 0) and rows(0, 1) are therefore CODE in the rows C3 and C1, and the call
        ' again leaves EOF set.
        Dim rows As Object(,) = CType(categories.GetRows(-1, 0, "CODE"), Object(,))
        Assert.Equal({"C3", "C1"}, {rows(0, 0), rows(0, 1)})
        Assert.True(categories.EOF)
    End Sub

    <Fact>
    Public Sub ErrorDescriptionSetThroughAttributesMakesEachObjectInvalid()
        ' For each of the six objects, an error text written through Attributes must make IsValid
        ' False and be read back unchanged.
        For Each name As String In {"DRPositionCat", "DRPosition", "DRPackage", "DRPackageArt", "DOPosition", "DOPositionRow"}
            Dim obj As ISAFObject = Open(name)
            obj.Attributes(ErrorDescription) = "Locked"
            Assert.False(obj.IsValid, name)
            Assert.Equal("Locked", obj.Attributes(ErrorDescription))
        Next
    End Sub
End Class
