Imports WhosOnOffice365

''' <summary>
''' Round-trip tests for clsXML. A writer builds XML with XMLAddHeader, section tags and Append
''' calls, and Reader copies its GetXML into a fresh clsXML whose Extract pulls each value back by
''' tag name. Extract reads forward only, so values are asked for in document order, and reading
''' stops at the ExtractUntil tag. A failed Extract returns False and resets the variable to the
''' empty value of its current type. Append writes nothing for empty, zero or False values.
''' </summary>
Public Class clsXMLTests

    Private Shared Function Reader(Writer As clsXML) As clsXML
        Dim lReader As New clsXML
        lReader.XML = Writer.GetXML()
        Return lReader
    End Function

    <Fact>
    Public Sub WrittenValuesReadBackInDocumentOrder()
        Dim lWriter As New clsXML
        lWriter.XMLAddHeader()
        lWriter.XMLSectionStart("Contact")
        lWriter.Append("Ann & <Bob>", "Name")
        lWriter.Append(42, "Age")
        lWriter.Append(True, "Active")
        lWriter.Append(#2024-03-05 14:30:15#, "Seen")
        ' AppendXML adds its text as raw markup, so the Inner tag inside it can be extracted by
        ' its own name.
        lWriter.AppendXML("<Inner>x</Inner>" & vbLf, "Extra")
        lWriter.XMLSectionEnd("Contact")
        Assert.StartsWith("<?xml", lWriter.GetXML())

        Dim lReader = Reader(lWriter)
        ' Each variable's starting value sets the type Extract converts the text to, so these are
        ' typed even though they are declared As Object.
        Dim lName As Object = "", lAge As Object = 0, lActive As Object = False, lSeen As Object = Date.MinValue, lInner As Object = ""
        Assert.True(lReader.Extract(lName, "Name"))
        Assert.True(lReader.Extract(lAge, "Age"))
        Assert.True(lReader.Extract(lActive, "Active"))
        Assert.True(lReader.Extract(lSeen, "Seen"))
        Assert.True(lReader.Extract(lInner, "Inner"))
        Assert.Equal("Ann & <Bob>", lName)
        Assert.Equal(42, lAge)
        Assert.Equal(True, lActive)
        Assert.Equal(#2024-03-05 14:30:15#, lSeen)
        Assert.Equal("x", lInner)
    End Sub

    <Fact>
    Public Sub ControlCharactersAndWideCharactersSurvive()
        Dim lWriter As New clsXML
        Dim lText = "a" & vbTab & "b" & vbCrLf & "c" & Chr(26) & ChrW(&H3A9) & "é"
        lWriter.Append(lText, "Text")
        Dim lValue As Object = ""
        Assert.True(Reader(lWriter).Extract(lValue, "Text"))
        Assert.Equal(lText, lValue)
    End Sub

    <Fact>
    Public Sub TextHoldingAnEntityReadsBackAsWritten()
        Dim lWriter As New clsXML
        ' The ampersands must be escaped on writing and unescaped only once on reading, or the
        ' text would come back as "<b>".
        lWriter.Append("Type &lt;b&gt; for bold", "Text")
        Dim lValue As Object = ""
        Assert.True(Reader(lWriter).Extract(lValue, "Text"))
        Assert.Equal("Type &lt;b&gt; for bold", lValue)
    End Sub

    <Fact>
    Public Sub ValueAfterExtractUntilIsNotRead()
        Dim lReader As New clsXML
        lReader.XML = "<head><a>1</a></head><body><b>2</b></body>"
        ' The stop tag is given as "Body" yet halts at body, so the match ignores case; "a" stands
        ' before it and still reads.
        lReader.ExtractUntil = "Body"
        Dim lA As Object = 0, lB As Object = 0
        Assert.True(lReader.Extract(lA, "a"))
        Assert.False(lReader.Extract(lB, "b"))
        Assert.Equal(1, lA)
        Assert.Equal(0, lB)
    End Sub

    <Fact>
    Public Sub MissingOrEarlierTagGivesTheEmptyValueOfTheVariablesType()
        Dim lReader As New clsXML
        lReader.XML = "<a>x</a><b>y</b>"
        Dim lB As Object = "", lA As Object = "kept?", lCount As Object = 7, lWhen As Object = Now
        Assert.True(lReader.Extract(lB, "b"))
        ' Reading is forward only: "a" stands before the last value read.
        Assert.False(lReader.Extract(lA, "a"))
        Assert.False(lReader.Extract(lCount, "missing"))
        Assert.False(lReader.Extract(lWhen, "missing"))
        Assert.Equal("", lA)
        Assert.Equal(0, lCount)
        Assert.Equal(Date.MinValue, lWhen)
    End Sub

    <Fact>
    Public Sub EmptyZeroAndFalseValuesAreNotWritten()
        Dim lWriter As New clsXML
        lWriter.Append("", "S")
        lWriter.Append(0, "I")
        lWriter.Append(False, "B")
        ' No element is written for these values, not even an empty tag.
        Assert.Equal("", lWriter.GetXML())
    End Sub
End Class
