' WinForms controls, the clipboard and the token game share state: run the tests one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestFiles
    ''' <summary>Full path of a file in tests/data, copied beside the test assembly.</summary>
    Function DataFile(name As String) As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(GetType(TestFiles).Assembly.Location), "data", name)
    End Function
End Module
