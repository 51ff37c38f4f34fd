Imports System.Xml

Public Class XmlPostTests
    <Fact>
    Public Sub Posts_a_document_and_reads_the_reply_or_gives_Nothing()
        Dim doc As New XmlDocument
        doc.LoadXml("<jobs><job code=""R1"">Welder</job><job code=""R2"">Driver</job></jobs>")
        Dim url = "http://127.0.0.1:" & HttpPort & "/jobs/post"
        Dim expected = "<response><root>jobs</root><children>2</children></response>"
        ' The server replies with the root name and child count of what it received, so an equal
        ' reply shows the whole document arrived; the module and Zipcodes each have their own
        ' PostXMLTransaction.
        Assert.Equal(expected, AllCRFunctions.PostXMLTransaction(url, doc).OuterXml)
        Assert.Equal(expected, New Zipcodes().PostXMLTransaction(url, doc).OuterXml)
        ' An unreachable port gives Nothing rather than an exception.
        Assert.Null(AllCRFunctions.PostXMLTransaction("http://127.0.0.1:1/x", doc))
        Assert.Null(New Zipcodes().PostXMLTransaction("http://127.0.0.1:1/x", doc))
        ' the body goes out as UTF-8, as its content type says
        Dim code = Guid.NewGuid().ToString("N")
        doc.LoadXml("<jobs><job code=""" & code & """>Café</job></jobs>")
        AllCRFunctions.PostXMLTransaction(url, doc)
        Call New Zipcodes().PostXMLTransaction(url, doc)
        Dim received = New Net.WebClient() With {.Encoding = Text.Encoding.UTF8}
        ' One post from each method means exactly two received bodies should hold the é intact.
        Assert.Equal(2, received.DownloadString("http://127.0.0.1:" & HttpPort & "/received").Split({vbLf}, StringSplitOptions.None).Count(Function(b) b.Contains(code & """>Café<")))
    End Sub
End Class
