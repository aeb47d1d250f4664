Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' Checks a URL for an XML update feed, once when the object is created and again every four hours.
''' Each check runs updateWork on a BackgroundWorker thread. updateWork turns each update element
''' into an updateInformation and compares its major.minor with the running assembly's version. If
''' any entry is newer, the whole list is stored, completed is set and newUpdates is raised from the
''' worker thread. Callers read getUpdates after that event; it returns Nothing until a check that
''' finds a newer version succeeds.
''' </summary>
Public Class update
    Public Delegate Sub updateEventHandler()
    Public Event newUpdates As updateEventHandler
    Private WithEvents myTimer As New Timer
    Private u_foundUpdates As List(Of updateInformation)
    Private u_complete As Boolean = False
    Private u_URL As String

    Sub New(ByVal URL As String)
        u_URL = URL
        ' 14,400,000 ms is four hours between re-checks.
        myTimer.Interval = 14400000
        myTimer.Start()
        ' The first check runs at once instead of waiting for the first tick.
        checkForUpdates()
    End Sub

    Private Sub checkForUpdates()
        Try
            ' A fresh worker per call keeps the request and parsing off the calling thread, and
            ' any exception thrown while starting it is swallowed.
            Dim myWorker As New BackgroundWorker
            With myWorker
                AddHandler .DoWork, AddressOf updateWork
                .RunWorkerAsync()
            End With
        Catch ex As Exception
        End Try
    End Sub

    Public Sub updateWork(sender As Object, e As DoWorkEventArgs)
        Dim updates As XNamespace = ""
        Dim udUpdate As XName = updates.GetName("update")
        Dim udVersion As XName = updates.GetName("version")
        Dim udMajor As XName = updates.GetName("major")
        Dim udMinor As XName = updates.GetName("minor")
        Dim udMonth As XName = updates.GetName("month")
        Dim udDay As XName = updates.GetName("day")
        Dim udText As XName = updates.GetName("text")
        Dim udDate As XName = updates.GetName("date")
        Dim udURLx32 As XName = updates.GetName("URL32")
        Dim udURLx64 As XName = updates.GetName("URL64")
        Dim udRequired As XName = updates.GetName("required")

        Dim newUpdate As Boolean = False
        Dim foundUpdates As New List(Of updateInformation)

        Dim runningVersion As New updateInformation
        With runningVersion
            ' Build and Revision are stored as month and day, but only major and minor are
            ' compared below.
            .major = My.Application.Info.Version.Major
            .minor = My.Application.Info.Version.Minor
            .month = My.Application.Info.Version.Build
            .day = My.Application.Info.Version.Revision
        End With
        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create(u_URL)
            ' HttpWebRequest throws on error statuses, so failures land in the outer Catch.
            Dim response As HttpWebResponse = request.GetResponse()
            If response.StatusCode = HttpStatusCode.OK Then
                Dim xmlFile As XDocument
                Try
                    xmlFile = XDocument.Load(response.GetResponseStream)
                Finally
                    ' The response is closed once loading ends, even if the XML fails to parse.
                    response.Close()
                End Try
                For Each udRec In xmlFile.Descendants(udUpdate)
                    Dim ui As New updateInformation
                    With ui
                        ' Text values are converted to Short implicitly, so a non-numeric value
                        ' throws and aborts the whole check.
                        .major = udRec.Descendants(udVersion).Descendants(udMajor).Value
                        .minor = udRec.Descendants(udVersion).Descendants(udMinor).Value
                        .month = udRec.Descendants(udVersion).Descendants(udMonth).Value
                        .day = udRec.Descendants(udVersion).Descendants(udDay).Value
                        ' Items separated by ";" become bullet lines: "Fix A;Fix B" gives " - Fix
                        ' A" and " - Fix B", each followed by a newline.
                        Dim textItems() As String = udRec.Descendants(udText).Value.Split(";")
                        Dim textBuilder As New StringBuilder
                        For Each item In textItems
                            textBuilder.Append(" - ")
                            textBuilder.Append(item)
                            textBuilder.Append(Environment.NewLine)
                        Next
                        .text = textBuilder.ToString
                        .mydate = udRec.Descendants(udDate).Value
                        .URLx32 = udRec.Descendants(udURLx32).Value
                        .URLx64 = udRec.Descendants(udURLx64).Value
                        .requiredUpdate = udRec.Descendants(udRequired).Value
                    End With
                    ' With running version 2.3, a feed entry of 2.4 or 3.0 counts as newer, while
                    ' 2.3 or 1.9 does not.
                    If ui.major > runningVersion.major Or (ui.major = runningVersion.major And ui.minor > runningVersion.minor) Then
                        newUpdate = True
                        ' A later newer entry that is required marks the first list entry as
                        ' required, so the first item shows whether any newer update is mandatory.
                        If ui.requiredUpdate = True AndAlso foundUpdates.Count > 0 Then
                            foundUpdates.Item(0).requiredUpdate = True
                        End If
                    End If
                    ' Every entry is kept, including older ones, in feed order.
                    foundUpdates.Add(ui)
                Next

                ' Stored results change only when something newer was found; otherwise earlier
                ' results stay.
                If newUpdate = True Then
                    u_foundUpdates = foundUpdates
                    u_complete = True
                    RaiseEvent newUpdates()
                End If
            End If
        Catch ex As Exception
            ' A failed check clears the flag, so getUpdates returns Nothing even though
            ' u_foundUpdates still holds the last list.
            u_complete = False
        End Try
    End Sub

    Public ReadOnly Property getUpdates() As List(Of updateInformation)
        Get
            If u_complete Then
                Return u_foundUpdates
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property completed() As Boolean
        Get
            Return u_complete
        End Get
    End Property

    ''' <summary>
    ''' Each tick starts another background check.
    ''' </summary>
    Private Sub myTimerTick() Handles myTimer.Tick
        checkForUpdates()
    End Sub
End Class
''' <summary>
''' Holds one feed entry; setting either URL property also derives the matching download file name.
''' </summary>
Public Class updateInformation
    Public major As Short
    Public minor As Short
    Public month As Short
    Public day As Short
    Public text As String
    Private URL32 As String
    Private URL64 As String
    Public fileName32 As String
    Public fileName64 As String
    Public requiredUpdate As Boolean
    Public mydate As String

    Public Property URLx32() As String
        Get
            Return URL32
        End Get
        Set(ByVal value As String)
            URL32 = value
            If value.Contains("/") Then
                ' The file name is the text after the last "/": "a/b/setup.exe" gives "setup.exe".
                ' A URL without "/" leaves fileName32 unchanged.
                fileName32 = URL32.Substring(URL32.LastIndexOf("/") + 1, URL32.Length - URL32.LastIndexOf("/") - 1)
            End If
        End Set
    End Property
    Public Property URLx64() As String
        Get
            Return URL64
        End Get
        Set(ByVal value As String)
            URL64 = value
            If value.Contains("/") Then
                ' Same derivation as URLx32, applied to the 64-bit URL.
                fileName64 = URL64.Substring(URL64.LastIndexOf("/") + 1, URL64.Length - URL64.LastIndexOf("/") - 1)
            End If
        End Set
    End Property
End Class
