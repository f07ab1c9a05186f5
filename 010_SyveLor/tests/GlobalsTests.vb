Imports SyveLor
Imports SyveLor.PorterStemmerAlgorithm

''' <summary>
''' The text rules the chat jobs rest on: stemming, INI line encoding, durations, finding
''' addresses and numbers in text, transcript links, and matching a chat line to a canned
''' response subject.
''' </summary>
Public Class GlobalsTests

    <Fact>
    Public Sub StemmerFollowsEachStepOfThePorterDefinition()
        Dim Stemmer As New PorterStemmer
        ' One word per rule group: 1a, 1b (eed, ed/ing, double consonant, +e), 1c, 2, 3, 4, 5a, 5b.
        Dim Pairs As String(,) = {{"caresses", "caress"}, {"ponies", "poni"}, {"feed", "feed"}, {"agreed", "agre"},
                                  {"plastered", "plaster"}, {"hopping", "hop"}, {"falling", "fall"}, {"filing", "file"},
                                  {"conflated", "conflat"}, {"happy", "happi"}, {"sky", "sky"}, {"relational", "relat"},
                                  {"triplicate", "triplic"}, {"adjustment", "adjust"}, {"adoption", "adopt"},
                                  {"generalizations", "gener"}, {"probate", "probat"}, {"cease", "ceas"},
                                  {"controlling", "control"}, {"roll", "roll"}, {"connection", "connect"}}
        For i As Integer = 0 To Pairs.GetUpperBound(0)
            Assert.Equal(Pairs(i, 1), Stemmer.stemTerm(Pairs(i, 0)))
        Next
    End Sub

    <Fact>
    Public Sub EncodedLineHasNoBreaksAndDecodesBack()
        ' The text mixes CR LF pairs, a tab, a lone LF and a %...% placeholder.
        Dim Text As String = "Dear %CONTACT%," & vbCrLf & vbCrLf & "Line" & vbTab & "two" & vbLf
        Dim Encoded As String = SyveLor.Globals.ENCODELine(Text)
        Assert.DoesNotContain(vbCr, Encoded)
        Assert.DoesNotContain(vbLf, Encoded)
        Assert.DoesNotContain(vbTab, Encoded)
        ' The encoded form holds no CR, LF or tab, so it fits on one INI line, and decoding gives
        ' back the exact text.
        Assert.Equal(Text, SyveLor.Globals.DECODELine(Encoded))
    End Sub

    <Fact>
    Public Sub DurationsUseTheLargestUnitsThatApply()
        Assert.Equal("2:05", SyveLor.Globals.DurationFromSeconds(125))
        Assert.Equal("1:02:05", SyveLor.Globals.DurationFromSeconds(3725))
        ' 90061 seconds is 86400 + 3600 + 60 + 1, giving one day, then 1:01:01; below an hour the
        ' form is m:ss, as in 125 = 2:05.
        Assert.Equal("1 Day 1:01:01", SyveLor.Globals.DurationFromSeconds(90061))
        Assert.Equal("45 Mins", SyveLor.Globals.DurationFromMinutes(45))
        Assert.Equal("1 Hour", SyveLor.Globals.DurationFromMinutes(60))
        ' 2430 minutes is 40 hours and 30 minutes; this form keeps counting hours rather than
        ' turning them into days.
        Assert.Equal("40 Hours 30 Mins", SyveLor.Globals.DurationFromMinutes(2430))
    End Sub

    <Fact>
    Public Sub NumbersKeepTheirSignAndThousandsAsReportValues()
        ' The thousands separator is dropped and the minus sign kept.
        Assert.Equal(-1234.5, "-1,234.5".DblFromString)
    End Sub

    <Fact>
    Public Sub SurveyValuesAreRecognisedAsEmailOrPhone()
        Dim Email As New clsSurveyResult With {.FieldValue = "ann.lee@shop.example.com"}
        Dim Phone As New clsSurveyResult With {.FieldValue = "+44 (0)1234 567890"}
        Dim Sentence As New clsSurveyResult With {.FieldValue = "call +44 (0)1234 567890 or ann.lee@shop.example.com"}
        Assert.True(Email.IsEmail)
        Assert.False(Email.IsPhone)
        Assert.True(Phone.IsPhone)
        ' A value that holds both inside a sentence counts as neither, because only a whole value
        ' is recognised.
        Assert.False(Sentence.IsEmail)
        Assert.False(Sentence.IsPhone)
        Assert.Equal("+44 (0)1234 567890", SyveLor.Globals.ExtractFirstPhoneNumber(Sentence.FieldValue))
        ' With True, an address repeated in different case is returned once, and the sentence's
        ' final period is left off the last address.
        Assert.Equal({"a@b.example", "c@d.example"}, SyveLor.Globals.ExtractEmailAddresses("a@b.example, A@B.example and c@d.example.", True))
        ' Five bare digits are not taken as a phone number, and no match gives an empty string.
        Assert.Equal("", SyveLor.Globals.ExtractFirstPhoneNumber("order 12345"))
        ' A date-time value is rewritten when it is set and ends with the time in the current
        ' culture's long time format.
        Assert.EndsWith(New Date(1, 1, 1, 10, 30, 0).ToLongTimeString, New clsSurveyResult With {.FieldValue = "2024-05-06 10:30:00"}.FieldValue)
    End Sub

    <Fact>
    Public Sub TranscriptLineIsEncodedWithLinksAndHighlightsOnlyText()
        Dim Html As String = SyveLor.Globals.HTMLLineInlineLinks("1 < 2, see www.shop.example/help. or mail ann@shop.example")
        Assert.Equal("1 &lt; 2, see <a href='http://www.shop.example/help' target='_blank'>www.shop.example/help</a>. or mail <a href='mailto:ann@shop.example'>ann@shop.example</a>", Html)
        Dim Page As String = "<html><head><title>help</title></head><body><p class='help'>Help me</p></body></html>"
        Assert.Equal("<html><head><title>help</title></head><body><p class='help'><span class='highlight' style='background-color:yellow;'>Help</span> me</p></body></html>",
                     SyveLor.Globals.HTMLReplaceHighlighted(Page, "help"))
    End Sub

    <Fact>
    Public Sub ChatKeywordsLeaveOutCommonWordsNamesAndNumbersAndAddUp()
        ' The common-word list is loaded before tokenising.
        SyveLor.Globals.LoadCommonWords()
        Dim Keywords = SyveLor.Globals.Tokenizer.Tokenise(Nothing, "The refund for Ann, refund 42!", "Ann Lee", "", False)
        ' Tokenise adds to the list it is given, and Nothing starts a new one. Common words, the
        ' name from "Ann Lee" and 42 are left out; refund counts 2, and refunding and policy count
        ' 1 each, in first-seen order.
        Keywords = SyveLor.Globals.Tokenizer.Tokenise(Keywords, "What's the refunding policy?", "Ann Lee", "", False)
        Assert.Equal({"refund/2", "refunding/1", "policy/1"}, Keywords.Select(Function(k) k.Word & "/" & k.Count))
        ' Refunding stays its own word but stems to refund.
        Assert.Equal("refund", Keywords(1).WordStemmed)
    End Sub

    <Fact>
    Public Sub ChatLineMatchesCannedSubjectByStemmedWordsAndWildcards()
        Dim Canned As New clsCannedResponse With {.Subject = "Resetting passwords", .Response = "Use the reset link."}
        Dim Wild As New clsCannedResponse With {.Subject = "order %%%", .Response = "Your order is on its way."}
        ' Both subject words match the line by stem, giving 2; when only one of the two matches,
        ' the result is 0, not 1.
        Assert.Equal(2, Canned.SubjectMatchesChatLine(New clsChatLine(Now) With {.Text = "reset password"}))
        Assert.Equal(0, Canned.SubjectMatchesChatLine(New clsChatLine(Now) With {.Text = "reset account"}))
        Assert.True(Wild.SubjectMatchesChatLine(New clsChatLine(Now) With {.Text = "order 123"}) > 0)
        ' The wildcard takes three digits: 123 scores above 0, while four digits score 0.
        Assert.Equal(0, Wild.SubjectMatchesChatLine(New clsChatLine(Now) With {.Text = "order 1234"}))
    End Sub

End Class
