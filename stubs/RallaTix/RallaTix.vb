' Stand-in for the released RallaTix program, which the updater unpacks and starts.
' Started, it writes the command line it got to RallaTix.args beside itself, and ends.
Imports System.IO

Module RallaTix

    Sub Main()
        File.WriteAllText(Path.Combine(My.Application.Info.DirectoryPath, "RallaTix.args"), Command())
    End Sub
End Module
