' Opens the store given on the command line beside this program, sets each key=value pair, saves and prints it.
Module Program
    Sub Main(ByVal args As String())
        Using storage As New NoreStorage(args(0))
            Console.WriteLine("Load: {0}", storage.Load())
            For Each pair In args.Skip(1)
                Dim i = pair.IndexOf("="c)
                storage(pair.Substring(0, i)) = pair.Substring(i + 1)
            Next
            storage.Save()
            For Each kvp In storage.GetConfigInstance()
                Console.WriteLine("{0}={1}", kvp.Key, kvp.Value)
            Next
            Console.WriteLine("Count: {0}", storage.Count)
            Console.WriteLine("Md5: {0}", storage.Md5)
        End Using
    End Sub
End Module
