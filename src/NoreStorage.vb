Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms

Public Class NoreStorage
    Inherits MarshalByRefObject
    Implements IDisposable

#Region "Dispose"
    ''' <summary>
    ''' Set after the first call whether or not disposing is True, so later calls skip the release
    ''' block.
    ''' </summary>
    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clears the dictionary reference inside the structure, then resets the structure
                ' itself to its default value, then drops the alias in _dict.
                _storageStruct.AuthDict = Nothing
                _storageStruct = Nothing
                _dict = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Private variables"
    Private _StorageLocation As String
    Private _storageStruct As New StorageStructure
    ''' <summary>
    ''' Points at the same dictionary object as _storageStruct.AuthDict, so changes through the
    ''' indexer, Add and Remove are what Save hashes and serialises.
    ''' </summary>
    Private _dict As Dictionary(Of String, Object)
    Private _bf As BinaryFormatter = New BinaryFormatter()
    Private _ms As MemoryStream = New MemoryStream()
#End Region

#Region "Public properties"
    Public Property StorageLocation As String
        Get
            Return _StorageLocation
        End Get
        Set(ByVal value As String)
            _StorageLocation = value
        End Set
    End Property

    Public ReadOnly Property Md5 As String
        Get
            Return _storageStruct.Md5
        End Get
    End Property
#End Region

#Region "CTOR's"
    Sub New()
        Me.New(filename:="NoreStorage.cfg")
    End Sub

    Sub New(ByVal filename As String)
        Me.New(filename, Application.StartupPath)
    End Sub

    Sub New(ByVal filename As String, ByVal location As String)
        ' Joins the directory and file name with a backslash, so location "dir" and filename
        ' "x.cfg" give "dir\x.cfg".
        StorageLocation = String.Format("{0}\{1}", location, filename)
        _storageStruct.AuthDict = New Dictionary(Of String, Object)
        _dict = _storageStruct.AuthDict
    End Sub
#End Region

#Region "IO Stuff"
    Public Function Load() As Boolean
        Try
            ' A new formatter with the restricting binder is made on each load, and Save later
            ' reuses it.
            _bf = New BinaryFormatter() With {.Binder = New StorageBinder()}
            Dim buf As Byte() = My.Computer.FileSystem.ReadAllBytes(StorageLocation)
            ' A SerializationException from the binder, or any other read or cast error, is not
            ' caught here and reaches the caller; only a missing file returns False.
            _storageStruct = DirectCast(_bf.Deserialize(New MemoryStream(buf)), StorageStructure)


            Dim computedHash As String = Me.HashDict(_storageStruct.AuthDict)
            ' The stored hash must match one recomputed from the loaded entries, so an edited file
            ' or a reordered dictionary fails the check.
            If _storageStruct.Md5 = computedHash Then
                _dict = _storageStruct.AuthDict
                Return True
            Else
                ' Resetting the structure to Nothing clears both fields to their defaults, so the
                ' store starts empty and the bad data is dropped.
                _storageStruct = Nothing
                _storageStruct.AuthDict = New Dictionary(Of String, Object)
                _dict = _storageStruct.AuthDict
                Return False
            End If
        Catch ex As FileNotFoundException
            Return False
        End Try
    End Function

    Public Function Load(ByVal location As String) As Boolean
        StorageLocation = location
        Return Load()
    End Function

    Public Function Save() As Boolean
        ' The hash is refreshed from the current entries just before writing, keeping the saved
        ' Md5 consistent with the saved dictionary.
        _storageStruct.Md5 = HashDict(_dict)
        _ms = New MemoryStream()
        _bf.Serialize(_ms, _storageStruct)
        My.Computer.FileSystem.WriteAllBytes(StorageLocation, _ms.GetBuffer, False)

        Return True
    End Function
#End Region

#Region "MD5 stuff"
    ''' <summary>
    ''' Builds one "key=value" line per entry in enumeration order, with values written through
    ''' their ToString, so the result depends on both content and order.
    ''' </summary>
    Private Function HashDict(ByVal obj As Dictionary(Of String, Object)) As String
        Dim sb As New StringBuilder
        For Each kvp In obj
            sb.AppendLine(String.Format("{0}={1}", kvp.Key, kvp.Value))
        Next

        Dim md5data = Md5Enc(sb.ToString)
        ' Hashes the hex digest again with a fixed suffix appended, giving a second 32-character
        ' hex string.
        Return Md5Enc(String.Format("{0}NoreStorage", md5data))
    End Function

    Private Function Md5Enc(ByVal text As String) As String
        Dim buf() As Byte = Encoding.UTF8.GetBytes(text)
        Dim hasher = New MD5CryptoServiceProvider()
        Dim md5response As Byte() = hasher.ComputeHash(buf)

        Dim sb As New StringBuilder
        ' Each of the 16 digest bytes becomes two uppercase hex digits, so the result is always 32
        ' characters.
        For i = 0 To md5response.Length - 1
            sb.Append(md5response(i).ToString("X2"))
        Next
        Return sb.ToString
    End Function
#End Region

#Region "Public methods"
    Public Function GetConfigInstance() As Dictionary(Of String, Object)
        Return _storageStruct.AuthDict
    End Function

    ''' <summary>
    ''' Reading a missing key returns Nothing instead of throwing, and writing either replaces or
    ''' adds, so assignment never fails on duplicates.
    ''' </summary>
    Default Public Property Item(ByVal key As String) As Object
        Get
            If _dict.ContainsKey(key) Then
                Return _dict(key)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            If _dict.ContainsKey(key) Then
                _dict(key) = value
            Else
                _dict.Add(key, value)
            End If
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _storageStruct.AuthDict.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the key exists and overwrite is False, leaving the old value
    ''' unchanged.
    ''' </summary>
    Public Function Add(ByVal key As String, ByVal value As String, Optional overwrite As Boolean = False) As Boolean
        If _dict.ContainsKey(key) Then
            If overwrite Then
                _dict(key) = value
            Else
                Return False
            End If
        Else
            _dict.Add(key, value)
        End If
        Return True
    End Function

    Public Function Remove(ByVal key As String) As Boolean
        If _dict.ContainsKey(key) Then
            _dict.Remove(key)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Contains(ByVal key As String) As Boolean
        Return _dict.ContainsKey(key)
    End Function
#End Region

#Region "Internal structure"
    <Serializable()> _
    Private Structure StorageStructure
        Public AuthDict As Dictionary(Of String, Object)
        Public Md5 As String
    End Structure

    Private Class StorageBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Matches only on the type's full name and ignores the assembly name; a name outside the
        ''' four listed types throws, which stops deserialisation.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            For Each t In {GetType(StorageStructure), GetType(Dictionary(Of String, Object)), GetType(KeyValuePair(Of String, Object)), EqualityComparer(Of String).Default.GetType()}
                If t.FullName = typeName Then Return t
            Next
            Throw New SerializationException(String.Format("{0} is not a type of the store", typeName))
        End Function
    End Class
#End Region
End Class
