''' <summary>
''' Runs one update check against the feed URL given as the first argument and prints every entry it
''' reports, waiting up to five seconds for the newUpdates event.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim fired As New Threading.ManualResetEvent(False)
        Dim check As New update(args(0))
        AddHandler check.newUpdates, Sub() fired.Set()
        fired.WaitOne(5000)
        ' A timeout and a check that found nothing both end here.
        If Not check.completed Then
            Console.WriteLine("No newer version was found.")
            Return
        End If
        For Each ui In check.getUpdates
            Console.WriteLine("Version {0}.{1}.{2}.{3} of {4}{5}", ui.major, ui.minor, ui.month, ui.day, ui.mydate, If(ui.requiredUpdate, ", required", ""))
            Console.Write(ui.text)
            Console.WriteLine("  32-bit: {0} ({1})", ui.URLx32, ui.fileName32)
            Console.WriteLine("  64-bit: {0} ({1})", ui.URLx64, ui.fileName64)
        Next
    End Sub
End Module
