''' <summary>
''' Checks a NoreStorage file store with xUnit facts. Values saved by one instance load back into a
''' new instance with the same Md5, while an edited file loads as False and leaves the store empty,
''' and a missing file also loads as False. The indexer, Add and Remove follow fixed overwrite and
''' return rules. Each test gets its own temporary folder, which Dispose deletes with everything in
''' it. SavedStore builds the shared fixture of three keys, one of which holds Nothing.
''' </summary>
Public Class NoreStorageTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test writes into a fresh random
    ''' folder.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    Private Function SavedStore() As NoreStorage
        Dim storage As New NoreStorage("test.cfg", _folder)
        storage("colour") = "blue"
        storage.Add("size", "12")
        ' A key set to Nothing is still stored and counted, as the load test's count of 3 shows.
        storage("unset") = Nothing
        storage.Save()
        Return storage
    End Function

    <Fact>
    Public Sub SavedPairsLoadBackInANewInstance()
        Dim saved = SavedStore()
        Using loaded As New NoreStorage("test.cfg", _folder)
            Assert.True(loaded.Load())
            Assert.Equal("blue", loaded("colour"))
            Assert.Equal("12", loaded("size"))
            Assert.Equal(3, loaded.Count)
            Assert.True(loaded.Contains("unset"))
            Assert.Equal(saved.Md5, loaded.Md5)
        End Using
        saved.Dispose()
        ' After Dispose, Count is expected to throw NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() saved.Count)
    End Sub

    <Fact>
    Public Sub ChangedFileLoadsFalseAndEmptiesTheStore()
        SavedStore().Dispose()
        Dim file = Path.Combine(_folder, "test.cfg")
        Dim latin1 = Text.Encoding.GetEncoding(28591)
        ' Rewrites the saved bytes so "blue" becomes "gray" outside the store, and Load must then
        ' reject the file.
        IO.File.WriteAllBytes(file, latin1.GetBytes(latin1.GetString(IO.File.ReadAllBytes(file)).Replace("blue", "gray")))
        Using loaded As New NoreStorage("other.cfg", _folder)
            loaded("kept") = "no"
            ' A rejected file also clears the pair that was set before the load.
            Assert.False(loaded.Load(file))
            Assert.Equal(0, loaded.Count)
            Assert.Null(loaded("colour"))
            Using stream = IO.File.Create(file)
                ' A file holding a different serialized object makes Load throw rather than return
                ' False.
                Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, New List(Of String) From {"blue"})
            End Using
            Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() loaded.Load(file))
        End Using
    End Sub

    <Fact>
    Public Sub MissingFileLoadsFalse()
        Using storage As New NoreStorage("missing.cfg", _folder)
            Assert.False(storage.Load())
        End Using
    End Sub

    <Fact>
    Public Sub ItemAddAndRemoveRules()
        Using storage As New NoreStorage("test.cfg", _folder)
            Assert.Null(storage("key"))
            storage("key") = "a"
            storage("key") = "b"
            Assert.Equal("b", storage("key"))
            ' Add without overwrite refuses an existing key and keeps its value.
            Assert.False(storage.Add("key", "c"))
            Assert.Equal("b", storage("key"))
            Assert.True(storage.Add("key", "c", overwrite:=True))
            Assert.Equal("c", storage("key"))
            Assert.True(storage.Remove("key"))
            Assert.False(storage.Contains("key"))
            Assert.False(storage.Remove("key"))
        End Using
    End Sub
End Class
