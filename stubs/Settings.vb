' Stand-in for the mail server's administration libraries, which can't be had here: its settings.
' The catalogue is settings.tsv beside this assembly; the values set are kept as system options
' of type 0, keyed by scope.

Namespace CylaTia.Administration

    Public Class Settings

        ''' <summary>
        ''' The index keys that name the scope of each source's settings.
        ''' </summary>
        Private Shared ReadOnly ScopeKeys As New Dictionary(Of String, String()) From {
            {"platform", {}}, {"postoffice", {"Postoffice"}}, {"mailbox", {"Postoffice", "Mailbox"}},
            {"domain", {"Domain"}}, {"list", {"Postoffice", "List"}}}

        Private Shared Function Catalogue() As List(Of Setting)
            Dim file As String = Path.Combine(Path.GetDirectoryName(GetType(Settings).Assembly.Location), "settings.tsv")
            Return IO.File.ReadAllLines(file).Skip(1).Select(Function(line) New Setting(line.Split(ControlChars.Tab))).ToList
        End Function

        ''' <summary>
        ''' The setting of that name, Nothing where the catalogue has none.
        ''' </summary>
        Public Shared Function GetControl(name As String, index As Dictionary(Of String, String)) As Setting
            Return Catalogue().FirstOrDefault(Function(s) Store.Same(s.id, name))
        End Function

        Public Shared Function GetSettingList(index As Dictionary(Of String, String)) As List(Of KeyValuePair(Of String, Setting))
            Return Catalogue().Select(Function(s) New KeyValuePair(Of String, Setting)(s.id, s)).ToList
        End Function

        Public Class Setting
            Public value As String
            Public id As String
            Public source As String
            Public control As String
            Public datatype As String
            Public tag As String
            Private ReadOnly _Default As String
            Private ReadOnly _Help As String

            Friend Sub New(cells As String())
                id = cells(0)
                source = cells(1)
                control = cells(2)
                datatype = cells(3)
                tag = cells(4)
                _Default = cells(5)
                _Help = cells(6)
            End Sub

            Public Function GetHelpLabel(language As String) As String
                Return _Help
            End Function

            ''' <summary>
            ''' The scope, "source:name/name", where the index names just the scope of this
            ''' setting's source and what it names exists; else Nothing.
            ''' </summary>
            Private Function ScopeOf(index As Dictionary(Of String, String)) As String
                Dim keys As String() = Nothing
                If Not ScopeKeys.TryGetValue(source, keys) Then Return Nothing
                Dim given As List(Of String) = If(index, New Dictionary(Of String, String)).Where(Function(k) Not String.IsNullOrEmpty(k.Value)).Select(Function(k) k.Key).ToList
                If given.Count <> keys.Length OrElse Not keys.All(Function(k) given.Contains(k)) Then Return Nothing
                Dim names As String() = keys.Select(Function(k) index(k)).ToArray
                Dim found As Boolean = True
                Select Case source
                    Case "postoffice"
                        found = Store.Find(New Postoffice With {.Name = names(0)}).Any
                    Case "mailbox"
                        found = Store.Find(New Mailbox With {.Postoffice = names(0), .MailboxName = names(1)}).Any
                    Case "domain"
                        found = Store.Find(New Domain With {.DomainName = names(0)}).Any
                    Case "list"
                        found = Store.Find(New List With {.Postoffice = names(0), .Name = names(1)}).Any
                End Select
                Return If(found, source & ":" & String.Join("/", names), Nothing)
            End Function

            ''' <summary>
            ''' Fills value with the value set in the index's scope, else the default.
            ''' </summary>
            Public Function FetchControlValue(index As Dictionary(Of String, String)) As Boolean
                Dim scope As String = ScopeOf(index)
                If scope Is Nothing Then Return False
                value = SystemOption.GetSystemOption(0, scope, id, _Default, "", Nothing)
                Return True
            End Function

            Public Function SetValue(index As Dictionary(Of String, String)) As Boolean
                Dim scope As String = ScopeOf(index)
                If scope Is Nothing Then Return False
                SystemOption.SetSystemOption(0, scope, id, value, "")
                Return True
            End Function
        End Class
    End Class
End Namespace
