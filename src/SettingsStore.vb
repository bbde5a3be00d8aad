#Region "Imports"

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

#End Region

''' <summary>
''' Settings storage kept in local files.
''' </summary>
''' <remarks></remarks>
Friend Module SettingsStore

#Region "Members"

    ''' <summary>
    ''' Storage scopes.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum StoreScope
        ''' <summary>
        ''' Per-user storage.
        ''' </summary>
        ''' <remarks></remarks>
        User = 0
        ''' <summary>
        ''' Machine-wide storage.
        ''' </summary>
        ''' <remarks></remarks>
        Machine = 1
    End Enum

    ''' <summary>
    ''' Storage initialized.
    ''' </summary>
    ''' <remarks></remarks>
    Private _initialized As Boolean

    ''' <summary>
    ''' Lock for storage access.
    ''' </summary>
    ''' <remarks></remarks>
    Private _lock As Object = New Object()

    ''' <summary>
    ''' Storage.
    ''' </summary>
    ''' <remarks></remarks>
    Private _stores As New SortedDictionary(Of StoreScope, SortedList)

    ''' <summary>
    ''' Portable profile enabled.
    ''' </summary>
    ''' <remarks></remarks>
    Private _portable As Boolean = False

#End Region

#Region "Storage"

    ''' <summary>
    ''' Write a storage value.
    ''' </summary>
    ''' <param name="index">Item index.</param>
    ''' <param name="scope">Storage scope.</param>
    ''' <param name="value">Value.</param>
    ''' <remarks></remarks>
    Friend Sub SetValue(ByVal index As String, ByVal scope As StoreScope, ByVal value As Object)

        If Not _initialized Then
            ErrorReporter.LogMessage(ResourceStrings.GetString(-6207738))
            Return
        End If

        index = index.ToLower()
        SyncLock _lock
            _stores(scope)(index) = value
        End SyncLock

    End Sub

    ''' <summary>
    ''' Read a storage value.
    ''' </summary>
    ''' <param name="index">Item index.</param>
    ''' <param name="scope">Storage scope.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetValue(ByVal index As String, ByVal scope As StoreScope) As Object

        If Not _initialized Then
            ErrorReporter.LogMessage(ResourceStrings.GetString(-6207649))
            Return Nothing
        End If

        index = index.ToLower()
        SyncLock _lock
            If Not _stores(scope).ContainsKey(index) Then Return Nothing
            Return _stores(scope).Item(index)
        End SyncLock

    End Function

    ''' <summary>
    ''' Scramble or unscramble storage file data.
    ''' </summary>
    ''' <param name="data">Data.</param>
    ''' <remarks></remarks>
    Private Sub Scramble(ByRef data() As Byte)

        Dim key As Byte = 171
        Dim i As Integer

        For i = LBound(data) To UBound(data)
            data(i) = data(i) Xor key
            key = (key + 1) Mod 256
        Next

    End Sub

    ''' <summary>
    ''' Open storage file.
    ''' </summary>
    ''' <param name="scope">Storage scope to open.</param>
    ''' <param name="path">File path.</param>
    ''' <remarks></remarks>
    Private Sub LoadStore(ByVal scope As StoreScope, ByVal path As String)

        Try
            Dim binForm As New BinaryFormatter() With {.Binder = New StoreBinder()}

            Dim fileStream As New FileStream(path, FileMode.Open)
            Dim memStream As New MemoryStream()
            Dim Data(fileStream.Length - 1) As Byte

            fileStream.Read(Data, 0, fileStream.Length)
            fileStream.Close()

            Scramble(Data)

            memStream.Write(Data, 0, Data.Length)
            memStream.Seek(0, SeekOrigin.Begin)
            _stores.Item(scope) = DirectCast(binForm.Deserialize(memStream), SortedList)

            memStream.Close()

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' A store file holds a SortedList of plain values; a file naming any other type is refused.
    ''' </summary>
    ''' <remarks></remarks>
    Private NotInheritable Class StoreBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            For Each known As Type In {GetType(SortedList), GetType(Collections.Comparer), GetType(Globalization.CompareInfo)}
                If known.FullName = typeName Then Return known
            Next
            Throw New System.Runtime.Serialization.SerializationException(typeName)
        End Function
    End Class

    ''' <summary>
    ''' Initialize storage.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Initialize()

        _stores(StoreScope.Machine) = New SortedList
        _stores(StoreScope.User) = New SortedList

        ' Only read storage if the portable profile is not enabled.
        For Each s As String In Environment.GetCommandLineArgs()
            s = s.ToLower()
            If s = ResourceStrings.GetString(-6207560) Or s = ResourceStrings.GetString(-6207579) Then
                _portable = True
                Exit For
            End If
        Next

        If Not _portable Then
            LoadStore(StoreScope.User, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + ResourceStrings.GetString(-6207598))
            LoadStore(StoreScope.Machine, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + ResourceStrings.GetString(-6207598))
        End If

        _initialized = True

    End Sub

    ''' <summary>
    ''' Save storage file.
    ''' </summary>
    ''' <param name="scope">Storage scope to save.</param>
    ''' <param name="path">File path.</param>
    ''' <remarks></remarks>
    Private Sub SaveStore(ByVal scope As StoreScope, ByVal path As String)

        Try
            Dim binForm As New BinaryFormatter()

            Dim fileStream As New FileStream(path, FileMode.Create)
            Dim memStream As New MemoryStream()
            binForm.Serialize(memStream, _stores.Item(scope))

            Dim Data(memStream.Length - 1) As Byte
            memStream.Seek(0, SeekOrigin.Begin)
            memStream.Read(Data, 0, memStream.Length)

            Scramble(Data)

            fileStream.Write(Data, 0, Data.Length)
            fileStream.Close()
            memStream.Close()

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Save storage.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SaveAll()

        ' The portable profile never read the stored files, so it leaves them as they are.
        If _portable Then Return

        SyncLock _lock
            SaveStore(StoreScope.User, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + ResourceStrings.GetString(-6207598))
            SaveStore(StoreScope.Machine, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + ResourceStrings.GetString(-6207598))
        End SyncLock

    End Sub

    ''' <summary>
    ''' Force full store save.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Save()

        SaveAll()

    End Sub

#End Region

End Module
