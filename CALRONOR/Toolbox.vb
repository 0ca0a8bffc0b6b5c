Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.Toolbox

    Public NotInheritable Class Commons1
        Private Shared mKey As String

        ''' <summary>
        ''' Records the activation key. Nothing checks it.
        ''' </summary>
        Public Shared Sub Activate(key As String)
            mKey = key
        End Sub
    End Class

    ''' <summary>
    ''' Message boxes titled Title, and the progress window mProgBar. Between Lock and Release,
    ''' Show only collects its messages; Release shows them together in one box.
    ''' </summary>
    Public NotInheritable Class MessageBoxX
        Public Shared Title As String = ""
        Public Shared mProgBar As ProgressBarX
        Private Shared mLocked As Boolean
        Private Shared ReadOnly mHeld As New List(Of String)

        Public Shared Sub Show(text As String, isError As Boolean, isWarning As Boolean, ignoreLock As Boolean)
            If mLocked AndAlso Not ignoreLock Then
                mHeld.Add(text)
                Exit Sub
            End If
            Dim icon As MessageBoxIcon = If(isError, MessageBoxIcon.Error, If(isWarning, MessageBoxIcon.Warning, MessageBoxIcon.None))
            MessageBox.Show(text, Title, MessageBoxButtons.OK, icon)
        End Sub

        ''' <summary>
        ''' Messages still held from an earlier Lock are dropped unless keepHeld is True.
        ''' </summary>
        Public Shared Sub Lock(keepHeld As Boolean)
            If Not keepHeld Then mHeld.Clear()
            mLocked = True
        End Sub

        Public Shared Sub Release(owner As IWin32Window)
            mLocked = False
            If mHeld.Count = 0 Then Exit Sub
            Dim text As String = String.Join(vbCrLf & vbCrLf, mHeld)
            mHeld.Clear()
            MessageBox.Show(owner, text, Title)
        End Sub

        ''' <summary>
        ''' Opens the progress window. The bar runs from 0 to barMaximum over steps steps and starts
        ''' at startStep (a negative one counts as 0).
        ''' </summary>
        Public Shared Sub StartProgressionBarX(title As String, description As String, steps As Integer, barMaximum As Integer, startStep As Integer, owner As IWin32Window)
            mProgBar = New ProgressBarX(title, description, steps, barMaximum, startStep)
            mProgBar.Show(owner)
            Application.DoEvents()
        End Sub

        ''' <summary>
        ''' A description that is not Nothing replaces the label's text.
        ''' </summary>
        Public Shared Sub NextStepForward(n As Integer, description As String)
            mProgBar.StepForward(n)
            If description IsNot Nothing Then mProgBar.ProgressDescription = description
            Application.DoEvents()
        End Sub

        Public Shared Sub CloseProgressBar()
            mProgBar.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The progress window: a description label, the bar and a Cancel button. Cancel only sets
    ''' CancelClicked; the caller decides when to stop.
    ''' </summary>
    Public Class ProgressBarX
        Inherits Form

        Private ReadOnly mLabel As New Label With {.Location = New Point(12, 12), .Size = New Size(376, 20), .AutoEllipsis = True}
        Private ReadOnly mBar As New ProgressBar With {.Location = New Point(12, 40), .Size = New Size(376, 22)}
        Private ReadOnly mSteps As Integer
        Private mStep As Integer
        Private mCancelClicked As Boolean

        Friend Sub New(title As String, description As String, steps As Integer, barMaximum As Integer, startStep As Integer)
            Text = title
            ClientSize = New Size(400, 110)
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            mLabel.Text = description
            mBar.Maximum = barMaximum
            mSteps = Math.Max(1, steps)
            Dim btn As New Button With {.Text = "Cancel", .Location = New Point(313, 74)}
            AddHandler btn.Click, Sub() mCancelClicked = True
            Controls.AddRange({mLabel, mBar, btn})
            StepForward(Math.Max(0, startStep))
        End Sub

        Public Property ProgressDescription As String
            Get
                Return mLabel.Text
            End Get
            Set(value As String)
                mLabel.Text = value
            End Set
        End Property

        Public ReadOnly Property CancelClicked As Boolean
            Get
                Return mCancelClicked
            End Get
        End Property

        Friend Sub StepForward(n As Integer)
            mStep += n
            mBar.Value = CInt(Math.Min(mBar.Maximum, CLng(mStep) * mBar.Maximum \ mSteps))
        End Sub
    End Class

    ''' <summary>
    ''' Named logs, each with a status and lines of text, shown together in one window.
    ''' </summary>
    Public Class LogTexts
        Private ReadOnly mNameHeader As String
        Private ReadOnly mStatusHeader As String
        Private ReadOnly mItems As New List(Of LogText)

        Public Sub New(nameHeader As String, statusHeader As String)
            mNameHeader = nameHeader
            mStatusHeader = statusHeader
        End Sub

        ''' <summary>
        ''' Adds a log at the end of the list, or at the top when insertFirst is True.
        ''' </summary>
        Public Function Add(name As String, status As String, insertFirst As Boolean) As LogText
            Dim log As New LogText(name, status)
            mItems.Insert(If(insertFirst, 0, mItems.Count), log)
            Return log
        End Function

        Public Sub Show(title As String, topMost As Boolean)
            Using frm As Form = DisplayForm(title, topMost)
                frm.ShowDialog()
            End Using
        End Sub

        ''' <summary>
        ''' The log window: a row per log (name and status), the chosen row's content in a text box
        ''' below it (the first row is chosen at start) and a Close button. An empty title gives "Log".
        ''' </summary>
        Public Function DisplayForm(title As String, topMost As Boolean) As Form
            Dim frm As New Form With {.Text = If(title = "", "Log", title), .ClientSize = New Size(640, 480),
                .TopMost = topMost, .StartPosition = FormStartPosition.CenterScreen}
            Dim txt As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True,
                .ScrollBars = ScrollBars.Both, .WordWrap = False}
            Dim lv As New ListView With {.Dock = DockStyle.Top, .Height = 180, .View = View.Details,
                .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
            lv.Columns.Add(mNameHeader, 380)
            lv.Columns.Add(mStatusHeader, 230)
            For Each log As LogText In mItems
                lv.Items.Add(New ListViewItem({log.Name, log.Status}) With {.Tag = log})
            Next
            AddHandler lv.SelectedIndexChanged,
                Sub()
                    If lv.SelectedItems.Count > 0 Then
                        txt.Text = String.Join(vbCrLf, DirectCast(lv.SelectedItems(0).Tag, LogText).Lines)
                    End If
                End Sub

            Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
            Dim btn As New Button With {.Text = "Close"}
            AddHandler btn.Click, Sub() frm.Close()
            pnl.Controls.Add(btn)
            frm.Controls.AddRange({txt, lv, pnl})
            frm.CancelButton = btn
            frm.ActiveControl = lv
            If lv.Items.Count > 0 Then lv.Items(0).Selected = True
            Return frm
        End Function
    End Class

    ''' <summary>
    ''' One log of LogTexts.
    ''' </summary>
    Public Class LogText
        Public Property Status As String
        Friend ReadOnly Name As String
        Friend ReadOnly Lines As New List(Of String)

        Friend Sub New(name As String, status As String)
            Me.Name = name
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Appends text as a new line, or to the last line when sameLine is True.
        ''' </summary>
        Public Sub AddContent(text As String, sameLine As Boolean)
            If sameLine AndAlso Lines.Count > 0 Then
                Lines(Lines.Count - 1) &= text
            Else
                Lines.Add(text)
            End If
        End Sub

        Public Sub AddSectionBreak()
            Lines.Add(New String("-"c, 60))
        End Sub
    End Class

    ''' <summary>
    ''' Lists objects by one of their properties and returns the chosen one after OK.
    ''' </summary>
    Public Class SelectObjectsDialog
        Inherits Form

        Private ReadOnly mList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details,
            .FullRowSelect = True, .HideSelection = False}

        Public Sub New()
            ClientSize = New Size(400, 300)
            StartPosition = FormStartPosition.CenterScreen
            Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            pnl.Controls.AddRange({cancel, ok})
            Controls.AddRange({mList, pnl})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        Public Property MultiSelect As Boolean
            Get
                Return mList.MultiSelect
            End Get
            Set(value As Boolean)
                mList.MultiSelect = value
            End Set
        End Property

        Public Property Title As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property

        ''' <summary>
        ''' Lists each item by the value of its property displayProperty, in one column headed
        ''' header (no header row when it is empty) and widthRatio of the list's width wide.
        ''' </summary>
        Public Sub PopulateItems(items As IEnumerable, displayProperty As String, header As String, widthRatio As Double)
            mList.HeaderStyle = If(header = "", ColumnHeaderStyle.None, ColumnHeaderStyle.Nonclickable)
            mList.Columns.Add(header, CInt(mList.ClientSize.Width * widthRatio))
            For Each item As Object In items
                Dim text As String = Convert.ToString(CallByName(item, displayProperty, CallType.Get))
                mList.Items.Add(New ListViewItem(text) With {.Tag = item})
            Next
        End Sub

        ''' <summary>
        ''' The first chosen item as it was given to PopulateItems, or Nothing.
        ''' </summary>
        Public ReadOnly Property SelectItem As Object
            Get
                If mList.SelectedItems.Count = 0 Then Return Nothing
                Return mList.SelectedItems(0).Tag
            End Get
        End Property
    End Class

End Namespace
