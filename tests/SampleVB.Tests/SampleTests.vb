Imports System.Threading
Imports Xunit
Imports Zalsaria.Upload.Tests

''' <summary>
''' xUnit builds one instance per test class through IClassFixture and passes it to each test, so
''' both tests share the same host over the sample's source folder.
''' </summary>
Public Class SampleVBHost
    Inherits StandIn

    Public Sub New()
        MyBase.New("002_SampleVB/src")
    End Sub
End Class

''' <summary>002_SampleVB on the IIS stand-in, used as a browser uses it.</summary>
Public Class SampleTests
    Implements IClassFixture(Of SampleVBHost)

    Private ReadOnly host As StandIn

    Public Sub New(ByVal host As SampleVBHost)
        Me.host = host
    End Sub

    <Fact>
    Public Sub UploadShowsProgressThenTheResultAndClosesThePopUp()
        ' With no cookie sent, the session cookie comes from this response's Set-Cookie header,
        ' and the 20-hex-digit upload id comes from the page.
        Dim page As String = host.Fetch("/Default.aspx", Nothing)
        Dim cookie As String = StandIn.Match(page, "Set-Cookie: (ASP.NET_SessionId=[^;]+)")
        Dim id As String = StandIn.Match(page, "'UPLID=([0-9a-f]{20})'")
        Assert.Contains("onClick=""submit_btn_click()""", page)
        ' Angle brackets in the file name check that the progress and result pages HTML-encode it.
        Dim body As Byte() = StandIn.Upload(page, "a<b>.txt", New String("x"c, 200000))
        Dim progress As String = Nothing
        ' Three quarters of the body length goes in alongside the polling callback, matching the
        ' 75% the progress page must reach.
        Dim back As String = host.Send("POST", "/Default.aspx?UPLID=" & id, cookie, StandIn.ContentType, body, body.Length * 3 \ 4,
            Sub()
                ' Polls every 50 ms, at most 100 times, and stops once 75% appears.
                For i As Integer = 1 To 100
                    Thread.Sleep(50)
                    progress = host.Fetch("/Progress.aspx?UPLID=" & id, cookie)
                    If progress.Contains("(75%)") Then Exit For
                Next
            End Sub)
        Assert.Contains("(75%)", progress)
        Assert.Contains("width:75%", progress)
        Assert.Contains("id=""file"">a&lt;b&gt;.txt<", progress)
        Assert.Contains("Refresh: 1,Progress.aspx?UPLID=" & id, progress)

        Assert.Contains("id=""file_name"">a&lt;b&gt;.txt<", back)
        Assert.Matches("id=""file_size"">[0-9.]+&nbsp;KB<", back)
        Assert.Matches("id=""total_time"">0:[0-9][0-9]<", back)

        ' Once the post has returned, the progress page for the same id must close the pop-up
        ' rather than refresh again.
        Dim closing As String = host.Fetch("/Progress.aspx?UPLID=" & id, cookie)
        Assert.Contains("window.close();", closing)
        Assert.DoesNotContain("Refresh:", closing)
    End Sub

    <Fact>
    Public Sub NoFileChosenPostsBackWithoutResultOrError()
        Dim page As String = host.Fetch("/Default.aspx", Nothing)
        Dim body As Byte() = StandIn.Upload(page, "", "")
        ' With no cookie, id or callback, the whole body length is passed.
        Dim back As String = host.Send("POST", "/Default.aspx", Nothing, StandIn.ContentType, body, body.Length, Nothing)
        Assert.StartsWith("HTTP/1.1 200", back)
        Assert.DoesNotContain("vysledek", back)
    End Sub
End Class
