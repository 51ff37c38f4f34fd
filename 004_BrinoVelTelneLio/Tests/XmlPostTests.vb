Imports System.Xml

Public Class XmlPostTests
    <Fact>
    Public Sub Posts_a_document_and_reads_the_reply_or_gives_Nothing()
        Dim doc As New XmlDocument
        doc.LoadXml("<jobs><job code=""R1"">Welder</job><job code=""R2"">Driver</job></jobs>")
        Dim url = "http://127.0.0.1:" & HttpPort & "/jobs/post"
        Dim expected = "<response><root>jobs</root><children>2</children></response>"
        Assert.Equal(expected, AllCRFunctions.PostXMLTransaction(url, doc).OuterXml)
        Assert.Equal(expected, New Zipcodes().PostXMLTransaction(url, doc).OuterXml)
        Assert.Null(AllCRFunctions.PostXMLTransaction("http://127.0.0.1:1/x", doc))
        Assert.Null(New Zipcodes().PostXMLTransaction("http://127.0.0.1:1/x", doc))
    End Sub
End Class
