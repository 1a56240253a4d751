Partial Class MainForm
    Inherits Form

    Private ReadOnly tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly tree As New TreeView With {.CheckBoxes = True, .Dock = DockStyle.Fill, .HideSelection = False}
    Private ReadOnly peers As New ComboBox With {.Width = 280, .DropDownStyle = ComboBoxStyle.DropDown}
    Private ReadOnly pair As New TextBox With {.Width = 620, .UseSystemPasswordChar = True}
    Private ReadOnly listing As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
    Private ReadOnly summary As New Label With {.AutoSize = True, .Text = "Select folders, then scan. Nothing is selected by default."}
    Private ReadOnly logBox As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly bar As New ProgressBar With {.Dock = DockStyle.Fill}
    Private ReadOnly state As New Label With {.AutoSize = True, .Text = "Ready — file migration only"}
    Private ReadOnly receivePath As New TextBox With {.Width = 580, .ReadOnly = True}
    Private ReadOnly receiveCode As New TextBox With {.Width = 760, .ReadOnly = True}
    Private ReadOnly scanButton As New Button With {.Text = "Scan selected", .AutoSize = True}
    Private ReadOnly sendButton As New Button With {.Text = "Start / Retry", .AutoSize = True, .Enabled = False}
    Private ReadOnly pauseButton As New Button With {.Text = "Pause", .AutoSize = True, .Enabled = False}
    Private ReadOnly cancelOperationButton As New Button With {.Text = "Cancel operation", .AutoSize = True, .Enabled = False}
    Private ReadOnly listenButton As New Button With {.Text = "Start receiving", .AutoSize = True}
End Class
