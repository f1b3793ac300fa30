' Stand-in for the Java runtime that jre.zip carries and for the POS that it starts (java.exe).
' With -version it reports itself as a Java 8 HotSpot Client VM on standard error, as Java does.
' Otherwise it writes its working directory and arguments to standard output and to
' java-started.txt in its working directory, then exits.
Module JavaStandIn
    Sub Main(args As String())
        If args.Length = 1 AndAlso args(0) = "-version" Then
            Console.Error.WriteLine("java version ""1.8.0_202""")
            Console.Error.WriteLine("Java(TM) SE Runtime Environment (build 1.8.0_202-b08)")
            Console.Error.WriteLine("Java HotSpot(TM) Client VM (build 25.202-b08, mixed mode)")
        Else
            Dim report As String = "Working directory: " & Environment.CurrentDirectory & Environment.NewLine &
                                   "Arguments: " & String.Join(" ", args) & Environment.NewLine
            Console.Write(report)
            IO.File.WriteAllText(IO.Path.Combine(Environment.CurrentDirectory, "java-started.txt"), report)
        End If
    End Sub
End Module
