' CloudServices replacement: the document cloud's server can't be had, so this small working
' stand-in keeps the documents in a folder on this machine, named by the URL:
'   <URL>\<HID>\<application id>\<document type>\<document id>\<file name>
' with the metadata and the reference string beside the file, in .metadata and .reference.
' Sign-in is not rebuilt: Login only checks that the folder is there. The dialogs are plain forms.
Namespace CloudServices
    Public Class CloudUser
        Public Property URL As String
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class CloudServices
        Public Shared Property CurrentUser As CloudUser
        Public ReadOnly Property URL As String

        Public Sub New(folder As String)
            URL = folder
        End Sub

        Public Function Login(userName As String, password As String, ByRef message As String) As Boolean
            If IO.Directory.Exists(URL) Then Return True
            message = "Die CloudServices sind nicht erreichbar: " & URL
            Return False
        End Function

        ''' <summary>Stores the document; its new id, or -1 when it can't.</summary>
        Public Function UploadFile(data As Byte(), hid As String, fileName As String, metadata As String, applicationId As Integer, documentType As Integer,
                                   reference As String, isPublic As Boolean, comment As String) As Integer
            Try
                If Not IO.Directory.Exists(URL) Then Return -1
                Dim id As Integer = Documents(Function(path) True).Select(Function(d) Integer.Parse(IO.Path.GetFileName(d))).DefaultIfEmpty(0).Max() + 1
                Dim folder As String = IO.Path.Combine(URL, hid, applicationId.ToString(), documentType.ToString(), id.ToString())
                IO.Directory.CreateDirectory(folder)
                IO.File.WriteAllBytes(IO.Path.Combine(folder, fileName), data)
                IO.File.WriteAllText(IO.Path.Combine(folder, ".metadata"), metadata)
                IO.File.WriteAllText(IO.Path.Combine(folder, ".reference"), reference)
                Return id
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>The folders of the documents whose path below the URL fits.</summary>
        Friend Function Documents(fits As Func(Of String(), Boolean)) As IEnumerable(Of String)
            Dim folders As IEnumerable(Of String) = {URL}
            For level As Integer = 1 To 4
                folders = folders.SelectMany(Function(f) IO.Directory.GetDirectories(f))
            Next
            Return folders.Where(Function(f) Integer.TryParse(IO.Path.GetFileName(f), Nothing) AndAlso fits(f.Split(IO.Path.DirectorySeparatorChar).Reverse().Take(4).Reverse().ToArray())).ToList()
        End Function

        ''' <summary>The HIDs that the store holds.</summary>
        Friend Function HIDs() As String()
            Return IO.Directory.GetDirectories(URL).Select(Function(f) IO.Path.GetFileName(f)).ToArray()
        End Function
    End Class

    Public Class Dialogs
        ''' <summary>Lets the user pick a document of that application and type; Nothing on Cancel, or with the message set where the store can't be reached.</summary>
        Public Shared Function GetDocumentDialog_SelectHID(cs As CloudServices, userName As String, password As String, applicationId As Integer, documentType As Integer,
                                                           ByRef message As String, owner As IWin32Window) As ISH.BLL.Documents.Document
            If Not cs.Login(userName, password, message) Then Return Nothing
            Dim list As New ListBox With {.Name = "lstDocuments", .Dock = DockStyle.Fill}
            For Each folder In cs.Documents(Function(p) p(1) = applicationId.ToString() AndAlso p(2) = documentType.ToString())
                list.Items.Add(New DocumentItem With {.Folder = folder})
            Next
            Dim item = TryCast(If(Show(owner, "Dokument auswählen", "Öffnen", list) = DialogResult.OK, list.SelectedItem, Nothing), DocumentItem)
            If item Is Nothing Then Return Nothing
            Return New ISH.BLL.Documents.Document With {.Data = IO.File.ReadAllBytes(item.DataFile)}
        End Function

        ''' <summary>{file name, metadata, HID, "True"}, "False" last on Cancel; Nothing where the store can't be reached.</summary>
        Public Shared Function GetSaveDialog(cs As CloudServices, userName As String, password As String, owner As IWin32Window, fileName As String, metadata As String, buttonText As String) As String()
            If Not cs.Login(userName, password, Nothing) Then Return Nothing
            Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
            Dim txtFileName As New TextBox With {.Name = "txtFileName", .Text = fileName, .Width = 300}
            Dim txtMetadata As New TextBox With {.Name = "txtMetadata", .Text = metadata, .Width = 300}
            Dim cboHID As New ComboBox With {.Name = "cboHID", .Width = 300}
            cboHID.Items.AddRange(cs.HIDs())
            panel.Controls.AddRange({New Label With {.Text = "Dateiname"}, txtFileName, New Label With {.Text = "Metadaten"}, txtMetadata, New Label With {.Text = "HID"}, cboHID})
            Dim ok As Boolean = Show(owner, "In Cloud bereitstellen", buttonText, panel) = DialogResult.OK
            Return {txtFileName.Text, txtMetadata.Text, cboHID.Text, ok.ToString()}
        End Function

        ''' <summary>A modal form with the content above an OK button (btnOK) and Cancel (btnCancel); the caller reads the content afterwards.</summary>
        Private Shared Function Show(owner As IWin32Window, title As String, buttonText As String, content As Control) As DialogResult
            Dim form As New Form With {.Text = title, .Width = 360, .Height = 300, .StartPosition = FormStartPosition.CenterParent}
            Dim btnOK As New Button With {.Name = "btnOK", .Text = buttonText, .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            form.Controls.AddRange({content, btnOK, btnCancel})
            form.AcceptButton = btnOK
            form.CancelButton = btnCancel
            Return form.ShowDialog(owner)
        End Function

        Private Class DocumentItem
            Public Folder As String
            Public ReadOnly Property DataFile As String
                Get
                    Return IO.Directory.GetFiles(Folder).First(Function(f) Not IO.Path.GetFileName(f).StartsWith("."))
                End Get
            End Property
            Public Overrides Function ToString() As String
                Return Folder.Split(IO.Path.DirectorySeparatorChar).Reverse().ElementAt(3) & ": " & IO.Path.GetFileName(DataFile)
            End Function
        End Class
    End Class
End Namespace
