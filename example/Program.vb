Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' Does the host's part: opens the drawing in the AutoCAD stand-in as the active document, sets the
''' cloud's current user, and shows UC_RedliningTree on a form, initialized with the connection string.
''' Arguments: drawing file, cloud folder, connection string ("SQLSERVER;Data Source=file").
''' </summary>
Module Program
    Sub Main(args As String())
        Core.Application.DocumentManager.MdiActiveDocument = Core.Application.DocumentManager.Open(args(0), False)
        CloudServices.CloudServices.CurrentUser = New CloudServices.CloudUser With {.URL = args(1), .UserName = Environment.UserName}
        Dim form As New Form With {.Text = "RKV Redlining", .Width = 380, .Height = 500}
        Dim tree As New UC_RedliningTree With {.Dock = DockStyle.Fill}
        form.Controls.Add(tree)
        tree.Init(args(2))
        System.Windows.Forms.Application.Run(form)
    End Sub
End Module
