' Stand-in for the updater program (updater.exe), which is another program and not part of this
' project. It notes each start with its process id in updater.log in its working folder, then
' waits a minute at most to be stopped.
Module Updater
    Sub Main()
        System.IO.File.AppendAllText("updater.log", Process.GetCurrentProcess().Id & Environment.NewLine)
        System.Threading.Thread.Sleep(60000)
    End Sub
End Module
