' Stand-in for the mail server's administration libraries, which can't be had here. The server's
' configuration is kept as plain tab-separated files, one a record type, in the folder that the
' environment variable CYLATIA_DATA names (else CylaTia in the user's local application data).
' Each call reads the files afresh, so one PowerShell run sees what another wrote.

Namespace CylaTia.Administration

    ''' <summary>
    ''' A row of one configuration file: the fields a record type declares are its columns. Used as
    ''' a filter, a field left Nothing, "" or -1 matches any value.
    ''' </summary>
    Public MustInherit Class StoredRecord
        Implements IDisposable

        Public Property Host As String
        Private _Found As List(Of StoredRecord)
        Private _Position As Integer

        ''' <summary>
        ''' Host "" names this machine, whose configuration is the only one there is.
        ''' </summary>
        Public Sub SetHost()
        End Sub

        Public Function Clone() As Object
            Return MemberwiseClone()
        End Function

        ''' <summary>
        ''' Fills the fields with the first record that the fields as they stand match: 1 when
        ''' found, else 0.
        ''' </summary>
        Protected Function FindFirst() As Integer
            _Found = Store.Find(Me)
            _Position = -1
            Return FindNext()
        End Function

        Protected Function FindNext() As Integer
            _Position += 1
            If _Found Is Nothing OrElse _Position >= _Found.Count Then Return 0
            For Each f As FieldInfo In Store.Columns(Me.GetType)
                f.SetValue(Me, f.GetValue(_Found(_Position)))
            Next
            Return 1
        End Function

        Public Sub FindClose()
            _Found = Nothing
        End Sub

        ''' <summary>
        ''' Called for each record read from its file, for values that are worked out rather than
        ''' stored.
        ''' </summary>
        Protected Friend Overridable Sub Refresh()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            FindClose()
        End Sub
    End Class

    Friend Module Store

        Function Folder() As String
            Dim dir As String = Environment.GetEnvironmentVariable("CYLATIA_DATA")
            If String.IsNullOrEmpty(dir) Then
                dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CylaTia")
            End If
            Directory.CreateDirectory(dir)
            Return dir
        End Function

        ''' <summary>
        ''' The folder on disk of a mailbox, group or list.
        ''' </summary>
        Function MailFolder(postoffice As String, mailbox As String) As String
            Return Path.Combine(Folder(), "mail", postoffice, mailbox)
        End Function

        Private ReadOnly ColumnsOf As New Concurrent.ConcurrentDictionary(Of Type, FieldInfo())

        ''' <summary>
        ''' The fields a record type keeps, found once for each type.
        ''' </summary>
        Function Columns(type As Type) As FieldInfo()
            Return ColumnsOf.GetOrAdd(type, Function(t) t.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance) _
                .Where(Function(f) f.DeclaringType IsNot GetType(StoredRecord)).ToArray)
        End Function

        Private Function FileOf(type As Type) As String
            Return Path.Combine(Folder(), type.Name & ".tsv")
        End Function

        Function Text(value As Object) As String
            Return If(value Is Nothing, "", Convert.ToString(value, CultureInfo.InvariantCulture))
        End Function

        Function Same(a As String, b As String) As Boolean
            Return String.Equals(Text(a), Text(b), StringComparison.OrdinalIgnoreCase)
        End Function

        Function Load(type As Type) As List(Of StoredRecord)
            Dim rows As New List(Of StoredRecord)
            If Not File.Exists(FileOf(type)) Then Return rows
            Dim lines As String() = File.ReadAllLines(FileOf(type))
            Dim fields As FieldInfo() = Columns(type)
            Dim header As FieldInfo() = lines(0).Split(ControlChars.Tab).Select(Function(name) fields.FirstOrDefault(Function(f) f.Name = name)).ToArray
            For Each line As String In lines.Skip(1)
                Dim cells As String() = line.Split(ControlChars.Tab)
                Dim row As StoredRecord = CType(Activator.CreateInstance(type), StoredRecord)
                For i As Integer = 0 To Math.Min(header.Length, cells.Length) - 1
                    If header(i) IsNot Nothing Then header(i).SetValue(row, Convert.ChangeType(cells(i), header(i).FieldType, CultureInfo.InvariantCulture))
                Next
                row.Refresh()
                rows.Add(row)
            Next
            Return rows
        End Function

        Private Sub Save(type As Type, rows As List(Of StoredRecord))
            Dim fields As FieldInfo() = Columns(type)
            Dim lines As New List(Of String) From {String.Join(ControlChars.Tab, fields.Select(Function(f) f.Name))}
            lines.AddRange(rows.Select(Function(r) String.Join(ControlChars.Tab, fields.Select(Function(f) Text(f.GetValue(r))))))
            File.WriteAllLines(FileOf(type), lines)
        End Sub

        ''' <summary>
        ''' Whether a row fits the filter, names and addresses compared case-insensitively. Exact:
        ''' every field must be the same, an empty one too.
        ''' </summary>
        Function Matches(filter As StoredRecord, row As StoredRecord, Optional exact As Boolean = False) As Boolean
            For Each f As FieldInfo In Columns(filter.GetType)
                Dim wanted As String = Text(f.GetValue(filter))
                If (exact OrElse (wanted <> "" AndAlso wanted <> "-1")) AndAlso Not Same(wanted, Text(f.GetValue(row))) Then Return False
            Next
            Return True
        End Function

        Function Find(Of T As StoredRecord)(filter As T) As List(Of T)
            Return Load(filter.GetType).Where(Function(r) Matches(filter, r)).Cast(Of T).ToList
        End Function

        ''' <summary>
        ''' Adds the record unless the same one is there already: True when added.
        ''' </summary>
        Function Insert(row As StoredRecord) As Boolean
            Dim rows As List(Of StoredRecord) = Load(row.GetType)
            If rows.Any(Function(r) Matches(row, r, True)) Then Return False
            rows.Add(row)
            Save(row.GetType, rows)
            Return True
        End Function

        ''' <summary>
        ''' Removes the records that the test picks: how many.
        ''' </summary>
        Function Delete(type As Type, test As Predicate(Of StoredRecord)) As Integer
            Dim rows As List(Of StoredRecord) = Load(type)
            Dim count As Integer = rows.RemoveAll(test)
            If count > 0 Then Save(type, rows)
            Return count
        End Function

        Function Delete(filter As StoredRecord) As Integer
            Return Delete(filter.GetType, Function(r) Matches(filter, r))
        End Function
    End Module
End Namespace
