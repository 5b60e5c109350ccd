' Stand-in for PrintExport.exe, the maker's weigh export program, which is not to be had. 005's USB
' drive management (FUSBKey, "Export weighs" and -E) copies Printer.txt, the weighs that the
' instrument printed to its drive, into the PrintExport folder beside WeighConsole, starts this
' program there and waits for it to end. This stand-in reports the weighs it finds there and ends.
Public Module Program
    Public Function Main() As Integer
        Dim lines As String() = IO.File.ReadAllLines("Printer.txt")
        Console.WriteLine("Printer.txt: " & lines.Count(Function(l) l.Trim() <> "") & " lines")
        Return 0
    End Function
End Module
