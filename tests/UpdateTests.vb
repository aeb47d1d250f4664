''' <summary>
''' Checks the update checker against a local HTTP feed. Each test builds an XML feed, subscribes to
''' newUpdates, and only then lets the server answer. The tests cover newer entries, repeated checks
''' driven by the internal timer, older or unreadable feeds, an unreachable address and file-name
''' extraction.
''' </summary>
Public Class updateTests
    ''' <summary>
    ''' Builds one feed entry where only major, minor and the required flag vary; month and day are
    ''' always 12 and 3.
    ''' </summary>
    Private Shared Function entry(major As Integer, minor As Integer, required As Boolean) As XElement
        Return <update>
                   <version><major><%= major %></major><minor><%= minor %></minor><month>12</month><day>3</day></version>
                   <text>fixes;speed</text><date>2026-12-01</date>
                   <URL32>http://host/v/a32.exe</URL32><URL64>http://host/v/a64.exe</URL64>
                   <required><%= required %></required>
               </update>
    End Function

    Private Shared Sub assertNoUpdates(fired As ManualResetEvent, ParamArray checks As update())
        ' Waits the full three seconds and fails if any of the checks raised newUpdates.
        Assert.False(fired.WaitOne(3000))
        For Each check In checks
            Assert.False(check.completed)
            Assert.Null(check.getUpdates)
        Next
    End Sub

    <Fact>
    Public Sub newerEntryRaisesNewUpdatesWithEveryEntry()
        Using f As New feed(<updates><%= entry(99, 1, False) %><%= entry(98, 0, True) %><%= entry(0, 1, False) %></updates>)
            Dim fired As New ManualResetEvent(False)
            Dim check As New update(f.url)
            AddHandler check.newUpdates, Sub() fired.Set()
            f.answer()
            Assert.True(fired.WaitOne(10000))
            Assert.True(check.completed)
            Dim list = check.getUpdates
            ' Entries come back in feed order, and 0.1 is included even though an all-older feed
            ' raises nothing.
            Assert.Equal({"99.1.12.3", "98.0.12.3", "0.1.12.3"}, list.Select(Function(i) String.Join(".", i.major, i.minor, i.month, i.day)))
            ' 99.1 is expected to count as required although its own flag is False, while 98.0
            ' listed after it is required; 0.1, with no required entry after it, stays False.
            Assert.Equal({True, True, False}, list.Select(Function(i) i.requiredUpdate))
            ' The text fixes;speed is split at the semicolon into one line per item, each prefixed
            ' with a space and a dash.
            Assert.Equal(" - fixes" & Environment.NewLine & " - speed" & Environment.NewLine, list(2).text)
            Assert.Equal("2026-12-01", list(2).mydate)
            Assert.Equal("a32.exe", list(2).fileName32)
            Assert.Equal("a64.exe", list(2).fileName64)
        End Using
    End Sub

    <Fact>
    Public Sub timerChecksTheFeedAgain()
        Using f As New feed(<updates><%= entry(99, 1, False) %></updates>)
            Dim fired As Integer
            ' The check is created and its messages are pumped on this one thread, so a timer tied
            ' to that thread's message loop can tick.
            Dim pump As New Thread(
                Sub()
                    Application.DoEvents()
                    Dim check As New update(f.url)
                    AddHandler check.newUpdates, Sub() Interlocked.Increment(fired)
                    ' Shortens the private timer's interval through reflection; the value is used
                    ' late-bound, so only an Interval property is needed.
                    GetType(update).GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(check).Interval = 1000
                    f.answer()
                    ' With 1000 ms ticks, 4.5 seconds of pumping leaves room for the four requests
                    ' and events asserted below.
                    Dim deadline = Now.AddSeconds(4.5)
                    While Now < deadline
                        Application.DoEvents()
                        Thread.Sleep(20)
                    End While
                End Sub)
            pump.Start()
            pump.Join()
            Assert.True(f.requests >= 4)
            Assert.True(fired >= 4)
        End Using
    End Sub

    <Fact>
    Public Sub olderEntriesRaiseNothing()
        Using f As New feed(<updates><%= entry(0, 9, True) %><%= entry(0, 1, False) %></updates>)
            Dim fired As New ManualResetEvent(False)
            Dim check As New update(f.url)
            AddHandler check.newUpdates, Sub() fired.Set()
            f.answer()
            assertNoUpdates(fired, check)
        End Using
    End Sub

    <Fact>
    Public Sub unreadableFeedRaisesNothing()
        Dim broken = entry(99, 1, False)
        ' A non-numeric major version makes the entry unreadable.
        broken.<version>.<major>.Value = "x"
        Using f As New feed(<updates><%= broken %></updates>)
            Dim fired As New ManualResetEvent(False)
            Dim check As New update(f.url)
            ' Nothing listens on a freeURL port, so this check cannot connect.
            Dim unreachable As New update(feed.freeURL())
            AddHandler check.newUpdates, Sub() fired.Set()
            AddHandler unreachable.newUpdates, Sub() fired.Set()
            f.answer()
            assertNoUpdates(fired, check, unreachable)
        End Using
    End Sub

    <Fact>
    Public Sub fileNameIsThePartAfterTheLastSlash()
        Dim ui As New updateInformation With {.URLx32 = "http://host/v/setup32.exe", .URLx64 = "setup64.exe"}
        Assert.Equal("setup32.exe", ui.fileName32)
        ' A URL without a slash yields Nothing rather than the whole string.
        Assert.Null(ui.fileName64)
    End Sub
End Class
