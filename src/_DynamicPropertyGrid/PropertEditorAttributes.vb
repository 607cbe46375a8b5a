' Provides property-grid editors and converters. A multiline text box is shown through
' PropertyEditorBase. A checkbox glyph is painted for Boolean values. A converter offers a fixed
' drop-down of strings. Modal file and folder pickers return the chosen path as a string. The
' list, file and folder editors each look up their own nested ListAttribute on the edited
' property, so one property can declare its choices, dialog title, filter or folder options. With
' no attribute present the pickers fall back to built-in defaults.
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Windows.Forms.Design

Namespace _DynamicPropertyGrid
	''' <summary>
	''' Using this editor you can edit a property via unvisible textbox in multiline mode, but it can not render any binary (unsupported char) data in it!
	''' </summary>
	Public Class EditorTextBoxMultiline
		Inherits PropertyEditorBase


#Region "  TypeEditor  "

		''' <summary>
		''' Holds the control from the latest GetEditControl call; GetEditedValue reads this field
		''' rather than the control passed to it.
		''' </summary>
		Private WithEvents myControl As ucTextboxMultiline

		''' <summary>
		''' A fresh control is created for each edit, so IsCanceled starts False every time.
		''' </summary>
		Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
			myControl = New ucTextboxMultiline()
			myControl.Visible = True
			myControl.oTxt.Text = CurrentValue
			Return myControl
		End Function

		Protected Overrides Function GetEditedValue(ByVal EditControl As Control, _
		ByVal PropertyName As String, ByVal OldValue As Object) As Object
			If myControl Is Nothing Then Return OldValue
			' Escape marks the control canceled, so the value stays unchanged.
			If myControl.IsCanceled Then Return OldValue
			Return myControl.oTxt.Text
		End Function

#End Region


		''' <summary>
		''' When the control is hidden, the drop-down window is closed, which ends the edit.
		''' </summary>
		Private Sub myControl_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles myControl.VisibleChanged
			If myControl.Visible = False Then
				CloseDropDownWindow()
			End If
		End Sub

		Private Class ucTextboxMultiline
			Inherits UserControl

			Friend WithEvents oTxt As New TextBox

			Public IsCanceled As Boolean = False

			' init
			Public Sub New()
				MyBase.New()

				oTxt.Parent = Me
				oTxt.Multiline = True
				oTxt.Dock = DockStyle.Fill
				oTxt.Visible = True
			End Sub


			''' <summary>
			''' Enter is rewritten to Ctrl+Enter but not passed on, so the function ends with its
			''' default of False for it. Escape sets IsCanceled before normal dialog handling. Any
			''' exception is swallowed and also yields False.
			''' </summary>
			Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
				Try
					Select Case keyData
						Case Keys.Enter
							keyData = Keys.Control Or Keys.Enter
						Case Keys.Escape
							Me.IsCanceled = True
							Return MyBase.ProcessDialogKey(keyData)
						Case Else
							Return MyBase.ProcessDialogKey(keyData)
					End Select
				Catch ex As Exception
				End Try
			End Function
		End Class
	End Class

	Public Class EditorCheckBox
		Inherits UITypeEditor

		Public Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
			Return True
		End Function

		Public Overrides Sub PaintValue(ByVal e As PaintValueEventArgs)
			' Painting assumes the value converts to Boolean; Nothing converts to False and draws
			' an unchecked box.
			Dim currentValue As Boolean = CBool(e.Value)
			Dim state As ButtonState

			'Select the state based on the value of the bool
			If currentValue = True Then
				state = ButtonState.Checked
			Else
				state = ButtonState.Normal
			End If

			'Draw a checkbox on the canvas
			ControlPaint.DrawCheckBox(e.Graphics, e.Bounds, state)
		End Sub
	End Class

	Public Class EditorList
		Inherits StringConverter

		<AttributeUsageAttribute(AttributeTargets.Property)> _
		Public Class ListAttribute
			Inherits Attribute

			''' <summary>
			''' The constructor copies the given strings into this list, so later changes to the
			''' caller's list do not show in the drop-down.
			''' </summary>
			Private _list As New List(Of String)

			Public Property List() As List(Of String)
				Get
					Return _list
				End Get
				Set(value As List(Of String))
					_list = value
				End Set
			End Property

			Sub New(ByVal list As List(Of String))
				_list.Clear()
				_list.AddRange(list)
			End Sub

		End Class

		''' <summary>
		''' Returns Nothing when there is no context or instance, or when the property carries no
		''' ListAttribute.
		''' </summary>
		Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
			If Not context Is Nothing AndAlso Not context.Instance Is Nothing Then
				Dim aList = DirectCast(context.PropertyDescriptor.Attributes(GetType(ListAttribute)), ListAttribute)
				If Not aList Is Nothing Then
					Return New StandardValuesCollection(aList.List)
				Else
					Return Nothing
				End If
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Exclusive values restrict the grid to the listed strings, so no free text can be typed
		''' in.
		''' </summary>
		Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
			Return True
		End Function

		' Indicates that this editor has a list of possible values
		' from which to choose, rather than a text box for a user
		' to enter the value directly in.
		Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
			Return True
		End Function
	End Class

	Public Class EditorFile
		Inherits UITypeEditor
		Private fileDlg As FileDialog

		<AttributeUsageAttribute(AttributeTargets.Property)> _
		Public Class ListAttribute
			Inherits Attribute

			Private _filter As String
			Private _title As String
			Private _save As Boolean
			Private _initialdirectory As String

			Public Property Filter() As String
				Get
					Return _filter
				End Get
				Set(value As String)
					_filter = value
				End Set
			End Property

			Public Property Title() As String
				Get
					Return _title
				End Get
				Set(value As String)
					_title = value
				End Set
			End Property
			Public Property Save() As Boolean
				Get
					Return _save
				End Get
				Set(value As Boolean)
					_save = value
				End Set
			End Property
			Public Property InitialDirectory() As String
				Get
					Return _initialdirectory
				End Get
				Set(value As String)
					_initialdirectory = value
				End Set
			End Property

			Sub New(ByVal title As String, ByVal filter As String, ByVal save As Boolean, ByVal initialdirectory As String)
				_title = title
				_filter = filter
				_save = save
				_initialdirectory = initialdirectory
			End Sub

		End Class

		''' <summary>
		''' Without a context, instance or provider, no dialog opens and the incoming value is
		''' returned as a string. Otherwise, Save in the attribute picks a save dialog over an open
		''' dialog, and only the open dialog requires the file to exist. Non-empty Filter, Title and
		''' InitialDirectory override the defaults. A canceled dialog leaves the value unchanged.
		''' </summary>
		Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal Value As Object) As Object

			If Not context Is Nothing AndAlso Not context.Instance Is Nothing AndAlso Not provider Is Nothing Then
				Dim aFile = DirectCast(context.PropertyDescriptor.Attributes(GetType(ListAttribute)), ListAttribute)

				Dim save As Boolean
				If Not aFile Is Nothing Then
					save = aFile.Save
				End If

				If save Then
					fileDlg = New SaveFileDialog
				Else
					fileDlg = New OpenFileDialog
				End If
				' VB string comparison treats Nothing as empty, so neither Nothing nor "" presets
				' the file name.
				If CStr(Value) <> "" Then fileDlg.FileName = CStr(Value)
				With fileDlg
					.ValidateNames = True
					.CheckFileExists = Not save
					.Filter = "*.*|*.*"
					If save = True Then
						.Title = "Save file"
					Else
						.Title = "Select file"
					End If

					If Not aFile Is Nothing Then
						If Not String.IsNullOrEmpty(aFile.Filter) Then
							.Filter = aFile.Filter
						End If
						If Not String.IsNullOrEmpty(aFile.Title) Then
							.Title = aFile.Title
						End If
						If Not String.IsNullOrEmpty(aFile.InitialDirectory) Then
							.InitialDirectory = aFile.InitialDirectory
						End If
					End If
				End With

				If fileDlg.ShowDialog = DialogResult.OK Then
					Value = fileDlg.FileName
				End If
				' The dialog is disposed after each use and recreated on the next edit.
				fileDlg.Dispose()

			End If

			Return CStr(Value)

		End Function

		''' <summary>
		''' Modal makes the grid show an ellipsis button that calls EditValue; without an instance
		''' the base style is used.
		''' </summary>
		Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
			If Not context Is Nothing AndAlso Not context.Instance Is Nothing Then
				Return UITypeEditorEditStyle.Modal
			Else
				Return MyBase.GetEditStyle(context)
			End If
		End Function

	End Class

	Public Class EditorFolder
		Inherits UITypeEditor
		Private pathDlg As _BrowserFolder.FolderBrowserDialogEx

		<AttributeUsageAttribute(AttributeTargets.Property)> _
		Public Class ListAttribute
			Inherits Attribute

			Private _NewFolderButton As Boolean
			Private _title As String

			Public Property NewFolderButton() As Boolean
				Get
					Return _NewFolderButton
				End Get
				Set(value As Boolean)
					_NewFolderButton = value
				End Set
			End Property

			Public Property Title() As String
				Get
					Return _title
				End Get
				Set(value As String)
					_title = value
				End Set
			End Property

			''' <summary>
			''' The string argument is converted to Boolean on assignment, so it must read as a
			''' Boolean such as "True".
			''' </summary>
			Sub New(ByVal title As String, ByVal newfolderbutton As String)
				_title = title
				_NewFolderButton = newfolderbutton
			End Sub

		End Class

		''' <summary>
		''' Follows EditValue of EditorFile with a folder dialog. The description defaults to
		''' "Select folder" unless the attribute gives a non-empty title. ShowNewFolderButton is set
		''' only when an attribute is present.
		''' </summary>
		Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal Value As Object) As Object
			If Not context Is Nothing AndAlso Not context.Instance Is Nothing AndAlso Not provider Is Nothing Then
				Dim aFolder = DirectCast(context.PropertyDescriptor.Attributes(GetType(ListAttribute)), ListAttribute)

				pathDlg = New _BrowserFolder.FolderBrowserDialogEx

				If CStr(Value) <> "" Then pathDlg.SelectedPath = CStr(Value)
				With pathDlg
					.Description = "Select folder"
					If Not aFolder Is Nothing Then
						If Not String.IsNullOrEmpty(aFolder.Title) Then
							.Description = aFolder.Title
						End If
						.ShowNewFolderButton = aFolder.NewFolderButton
					End If
				End With

				If pathDlg.ShowDialog = DialogResult.OK Then
					Value = pathDlg.SelectedPath
				End If
				pathDlg.Dispose()

			End If

			Return CStr(Value)

		End Function

		Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
			If Not context Is Nothing AndAlso Not context.Instance Is Nothing Then
				Return UITypeEditorEditStyle.Modal
			Else
				Return MyBase.GetEditStyle(context)
			End If
		End Function

	End Class

End Namespace
