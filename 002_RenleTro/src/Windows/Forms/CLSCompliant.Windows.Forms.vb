Option Explicit On
Option Infer Off
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace Windows.Forms
	
	''' <summary>
	''' This class provides instance based field and property validation
	''' </summary>
	''' <remarks>
	''' This class essentially wraps TextBoxes and validates their input.  It provides support for
	''' Integer, Long, UInteger, ULong, IP Address, Date and Double.  It also provides support for
	''' NotBlank, CustomExpression (including CustomExpression with RegEx).  Each type has a corresponding
	''' Add function that can be called with an associated control to wrap in validation.
	''' </remarks>
	<CLSCompliant(False)> _
	Public Class FormValidator
	    #Region "Delegates, Events and Fields"
		''' <summary>
		''' This delegate is used for handling CustomValidator events
		''' </summary>
		''' <param name="Ctrl">The control to be validated</param>
		''' <returns>A boolean, True if the Control's contents is valid, False otherwise</returns>
		Public Delegate Function CustomValidator(ByVal Ctrl As Control) As Boolean
		''' <summary>
		''' This delegate is used for handling CustomReformatter events
		''' </summary>
		''' <param name="Ctrl">The control to be reformatted</param>
		''' <returns>A boolean, True if the Control's contents were changed, False otherwise</returns>
        Public Delegate Function CustomReformatter(ByVal Ctrl As Control) As Boolean

		''' <summary>
		''' This delegate is used for handling the MovingFocusToControl event
		''' </summary>
		''' <param name="Ctrl">The control receiving focus</param>
		Public Delegate Sub MovingFocusToControlDelegate(ByVal Ctrl As Control)
		''' <summary>
		''' This delegate is used for handling the ControlValidated event
		''' </summary>
		''' <param name="Ctrl">The control from which the contents were validated</param>
		''' <param name="IsValid">A boolean whether or not the contents were valid</param>
		Public Delegate Sub ControlValidatedDelegate(ByVal Ctrl As Control, ByVal IsValid As Boolean)

		''' <summary>
		''' An event which fires when focus is moved to an invalid control so that it will not be 
		''' able to be navigated away from
		''' </summary>
		Public Event MovingFocusToControl As MovingFocusToControlDelegate
		''' <summary>
		''' An event which allows controls that show error status to turn off the error status 
		''' when the information in the control is validated.
		''' </summary>
		Public Event ControlValidated As ControlValidatedDelegate

		''' <summary>
		''' This is raised on every validation pass, even when IsValid did not change, and once
		''' while a control is being added. Handlers attached before the Add call see the starting
		''' state.
		''' </summary>
		Private Sub FireControlValidated(ByVal VCInfo As ValidationControlInfo)
			RaiseEvent ControlValidated(VCInfo.Ctrl, VCInfo.IsValid)
		End Sub

		''' <summary>
		''' The color to apply to controls that are not valid
		''' </summary>
		Public Shared ReadOnly InvalidBackColor As Color = Color.LightPink

		''' <summary>
		''' Entries are kept in the order the controls were added; GetFirstInvalidControl and
		''' SetFocusToFirstInvalidControl rely on that order.
		''' </summary>
		Private controlInfoList As New List(Of ValidationControlInfo)
		
		#End Region
		
		#Region "Add control methods"
		
		' The primary add control functions all lead down to this one
		Private Sub AddControl( _
			ByVal ValCtrlInfo As ValidationControlInfo, _
			ByVal InitValue As String)
			
			' Set the control info on the TAG property...
			ValCtrlInfo.Ctrl.Tag = ValCtrlInfo
			
			' Add the info to our list...
			controlInfoList.Add(ValCtrlInfo)
			
			' Initialize the control's text...
			ValCtrlInfo.Ctrl.Text = InitValue
			
			' Hook the standard Windows keyboard messages...
			AddHandler ValCtrlInfo.Ctrl.KeyPress, AddressOf Ctrl_KeyPress
			' The handlers are hooked only after Text has been given its initial value, so setting
			' it fires none of them; the explicit DoValidate at the end produces the first result
			' instead. The handlers find the info through Tag, which is overwritten above, so the
			' app must not keep its own value in Tag while the control is watched.
			AddHandler ValCtrlInfo.Ctrl.TextChanged, AddressOf Ctrl_TextChanged
			' Combo boxes are also validated when the selection changes, since NotBlank checks
			' SelectedIndex for them.
			Dim cmb As ComboBox = TryCast(ValCtrlInfo.Ctrl, ComboBox)
			If cmb IsNot Nothing Then
				AddHandler cmb.SelectedIndexChanged, AddressOf Cmb_SelectedIndexChanged
			End If
			' On Leave, the text is trimmed when AutoTrim is set, and leave formatting runs only
			' when the control is valid.
			AddHandler ValCtrlInfo.Ctrl.Leave, AddressOf Ctrl_Leave
			
			' Validate the initial value...
			ValCtrlInfo.DoValidate()
		End Sub
		
		''' <summary>
		''' Adds a new control to be validated by the form validator
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		Public Sub AddNotBlank(ByVal Ctrl As Control, ByVal InitValue As String)
			AddControl(New NotBlankValidationControlInfo(Me, Ctrl), InitValue)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is an integer
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddInteger( _
			ByVal Ctrl As Control, _
			ByVal InitValue As Integer, _
			ByVal MinValue As Integer, _
			ByVal MaxValue As Integer, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			' The typed overload always starts from InitValue.ToString. The String overload below
			' lets the first text be blank or out of range, for example "" with AllowBlank set.
			AddControl(New IntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is an integer
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddInteger( _
			ByVal Ctrl As Control, _
			ByVal InitValue As String, _
			ByVal MinValue As Integer, _
			ByVal MaxValue As Integer, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New IntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is an unsigned
		''' integer and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddUInteger( _
			ByVal Ctrl As Control, _
			ByVal InitValue As UInt32, _
			ByVal MinValue As UInt32, _
			ByVal MaxValue As UInt32, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New UIntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is an unsigned
		''' integer and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddUInteger( _
			ByVal Ctrl As Control, _
			ByVal InitValue As String, _
			ByVal MinValue As UInt32, _
			ByVal MaxValue As UInt32, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New UIntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is a long integer
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddLong( _
			ByVal Ctrl As Control, _
			ByVal InitValue As Int64, _
			ByVal MinValue As Int64, _
			ByVal MaxValue As Int64, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New LongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is a long integer
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddLong( _
			ByVal Ctrl As Control, _
			ByVal InitValue As String, _
			ByVal MinValue As Int64, _
			ByVal MaxValue As Int64, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New LongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is an unsigned
		''' long integer and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddULong( _
			ByVal Ctrl As Control, _
			ByVal InitValue As UInt64, _
			ByVal MinValue As UInt64, _
			ByVal MaxValue As UInt64, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New ULongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is an unsigned
		''' long integer and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddULong( _
			ByVal Ctrl As Control, _
			ByVal InitValue As String, _
			ByVal MinValue As UInt64, _
			ByVal MaxValue As UInt64, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New ULongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is a double
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="MaxLength">The maximum length of the string in the control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddDouble( _
			ByVal Ctrl As Control, _
			ByVal InitValue As Double, _
			ByVal MinValue As Double, _
			ByVal MaxValue As Double, _
			Optional ByVal MaxLength As Integer = 21, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			' The Double's ToString uses the current culture, matching the Double.TryParse used in
			' validation. MaxLength only limits typing; the initial text set from code is not cut
			' to it.
			AddControl(New DoubleValidationControlInfo(Me, Ctrl, MinValue, MaxValue, MaxLength, AlwaysAllowZero, AllowBlank), InitValue.ToString)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is a double
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="MaxLength">The maximum length of the string in the control</param>
		''' <param name="AlwaysAllowZero">If this value is true then the value zero will always be considered valid</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddDouble( _
			ByVal Ctrl As Control, _
			ByVal InitValue As String, _
			ByVal MinValue As Double, _
			ByVal MaxValue As Double, _
			Optional ByVal MaxLength As Integer = 21, _
			Optional ByVal AlwaysAllowZero As Boolean = False, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New DoubleValidationControlInfo(Me, Ctrl, MinValue, MaxValue, MaxLength, AlwaysAllowZero, AllowBlank), InitValue)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that the string
		''' represents a valid IP address.
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitIPAdrs">The initial value that will be set in the control</param>
		''' <remarks>If the input string is invalid or the parsed string cannot be re-parsed to the same value the string will not be considered a valid IP address.</remarks>
		Public Sub AddIPAddress(ByVal Ctrl As Control, ByVal InitIPAdrs As String)
			AddControl(New IPAddressValidationControlInfo(Me, Ctrl), InitIPAdrs)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is a date
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddDate( _
			ByVal Ctrl As Control, _
			ByVal InitValue As Date, _
			ByVal MinValue As Date, _
			ByVal MaxValue As Date, _
			Optional ByVal AllowBlank As Boolean = False)
			' The initial text is the Date's current-culture ToString, time included, which is the
			' form Date.TryParse reads back.
			AddControl(New DateValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AllowBlank), InitValue.ToString)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it is a date
		''' and that it is within a specific range
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitValue">The initial value that will be set in the control</param>
		''' <param name="MinValue">The minimum allowable value for this control</param>
		''' <param name="MaxValue">The maximum allowable value for this control</param>
		''' <param name="AllowBlank">If this value is true then blank value will always be considered valid</param>
		Public Sub AddDate( _
			ByVal Ctrl As Control, _
			ByVal InitValue As String, _
			ByVal MinValue As Date, _
			ByVal MaxValue As Date, _
			Optional ByVal AllowBlank As Boolean = False)
			AddControl(New DateValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AllowBlank), InitValue)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator to ensure that it matches the
		''' specific given pattern.
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitText">The initial value that will be set in the control</param>
		''' <param name="Pattern">The regular expression to use to validate the text</param>
		''' <param name="AutoTrim">True if the text should be automatically trimmed when the control is left, false otherwise</param>
		Public Sub AddCustomRegEx( _
			ByVal Ctrl As Control, _
			ByVal InitText As String, _
			ByVal Pattern As String, _
			Optional ByVal AutoTrim As Boolean = False)
			Dim VCInfo As New CustomRegExValidationControlInfo(Me, Ctrl, Pattern)
			' AutoTrim is read only on Leave, so setting it before or after AddControl gives the
			' same behavior.
			VCInfo.AutoTrim = AutoTrim
			AddControl(VCInfo, InitText)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator with a custom validation function
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitText">The initial value that will be set in the control</param>
		''' <param name="Validator">A delegate to call to perform validation.  If Nothing then this control is always considered valid.</param>
		''' <param name="AutoTrim">True if the text should be automatically trimmed when the control is left, false otherwise</param>
		Public Sub AddCustom( _
			ByVal Ctrl As Control, _
			ByVal InitText As String, _
			ByVal Validator As CustomValidator, _
			Optional ByVal AutoTrim As Boolean = False)
			' This overload never reformats; only the four-argument overload accepts a
			' reformatter.
			Dim VCInfo As New CustomValidationControlInfo(Me, Ctrl, Validator, Nothing)
			VCInfo.AutoTrim = AutoTrim
			AddControl(VCInfo, InitText)
		End Sub

		''' <summary>
		''' Adds a new control to be validated by the form validator with a custom validation function
		''' and a custom reformatting function
		''' </summary>
		''' <param name="Ctrl">The control to be validated, this must be a text box or have an overridden Text property</param>
		''' <param name="InitText">The initial value that will be set in the control</param>
		''' <param name="Validator">A delegate to call to perform validation.  If Nothing then this control is always considered valid.</param>
		''' <param name="Reformatter">A delegate to call to perform reformating.  If Nothing then this control is not reformatted.</param>
		Public Sub AddCustom( _
			ByVal Ctrl As Control, _
			ByVal InitText As String, _
			ByVal Validator As CustomValidator, _
			ByVal Reformatter As CustomReformatter)
			' AutoTrim stays False here, so text is not trimmed on Leave.
			AddControl(New CustomValidationControlInfo(Me, Ctrl, Validator, Reformatter), InitText)
		End Sub

		#End Region
		
		#Region "Interrogation methods"

		''' <summary>
		''' Checks to see if all controls that the validator is watching contain valid date, and if
		''' they are all valid it returns true.  If any control is found to contain invalid data 
		''' then it returns false.
		''' </summary>
		''' <returns>A boolean True if all controls are valid, false otherwise</returns>
		Public Function AllControlsAreValid() As Boolean
			' This also relies on the cached flags, and it returns True when no controls have been
			' added.
			Return (GetFirstInvalidControl() Is Nothing)
		End Function

		''' <summary>
		''' Finds the first control that has been detected as invalid and sets the focus to it
		''' </summary>
		Public Sub SetFocusToFirstInvalidControl()
			' When every control is valid, nothing is raised and focus stays where it is.
			Dim Ctrl As Control = GetFirstInvalidControl()
			If (Ctrl IsNot Nothing) Then
				' The event is raised before Select, so handlers run while focus is still on the
				' previous control.
				RaiseEvent MovingFocusToControl(Ctrl)
				Ctrl.[Select]()
			End If
		End Sub

		''' <summary>
		''' Finds the first control that has been detected as invalid and returns it.  Controls are 
		''' tested in the order that they were added.
		''' </summary>
		''' <returns>The first control that is invalid, Nothing if all are valid</returns>
		Public Function GetFirstInvalidControl() As Control
			Dim VCInfo As ValidationControlInfo
			For Each VCInfo In controlInfoList
				' This reads the flag cached by the last DoValidate and does not re-check the
				' text. Changes that raise neither TextChanged nor SelectedIndexChanged are missed
				' until ReValidateControl is called.
				If Not VCInfo.IsValid Then
					Return VCInfo.Ctrl
				End If
			Next

			Return Nothing
		End Function

		''' <summary>
		''' Looks to see if a given control is being validated by this form validator.
		''' </summary>
		''' <param name="Ctrl">The Control to be tested.</param>
		''' <returns>True if the control is being validated and is valid, false otherwise.</returns>
		Public Function IsControlValid(ByVal Ctrl As Control) As Boolean
			Dim VCInfo As ValidationControlInfo
			For Each VCInfo In controlInfoList
				If (Ctrl Is VCInfo.Ctrl) Then
					Return VCInfo.IsValid
				End If
			Next

			' An unknown control returns False, the same as an invalid one, so callers cannot tell
			' the two apart.
			Return False
		End Function

		''' <summary>
		''' Removes a control from being validated.
		''' </summary>
		''' <param name="Ctrl">The Control to be removed.</param>
		Public Sub RemoveControl(ByVal Ctrl As Control)
			' Passing Nothing does nothing.
			If (Ctrl IsNot Nothing) Then
				' Find the ValidationControlInfo structure for this control...
				Dim VCInfo As ValidationControlInfo = Nothing
				Dim TestVCInfo As ValidationControlInfo
				' The loop has no early exit, so it keeps the last matching entry.
				For Each TestVCInfo In controlInfoList
					If (Ctrl Is TestVCInfo.Ctrl) Then
						VCInfo = TestVCInfo
					End If
				Next
				
				' If there is none then we are not validating the control and there is nothing to do...
				If (VCInfo Is Nothing) Then
					Return
				End If
				
				' Remove our event handlers...
				RemoveHandler VCInfo.Ctrl.KeyPress, AddressOf Ctrl_KeyPress
				RemoveHandler VCInfo.Ctrl.TextChanged, AddressOf Ctrl_TextChanged
				' The combo handler is removed only for combo boxes, mirroring AddControl.
				Dim cmb As ComboBox = TryCast(VCInfo.Ctrl, ComboBox)
				If cmb IsNot Nothing Then
					RemoveHandler cmb.SelectedIndexChanged, AddressOf Cmb_SelectedIndexChanged
				End If
				RemoveHandler VCInfo.Ctrl.Leave, AddressOf Ctrl_Leave
				
				' Return the control to it's original color...
				VCInfo.Ctrl.BackColor = VCInfo.OriginalColor
				
				' Remove the control from our list...
				controlInfoList.Remove(VCInfo)
			End If
		End Sub
		
		''' <summary>
		''' Re-validates a control
		''' </summary>
		''' <param name="Ctrl">The control to be re-validated.</param>
		''' <remarks>Re-validation makes the best guess it can as to if a control is in focus or not</remarks>
		Public Sub ReValidateControl(ByVal Ctrl As Control)
            ' An unknown control is ignored silently; only the first matching entry is
            ' revalidated.
            Dim VCInfo As ValidationControlInfo

            For Each VCInfo In controlInfoList
                If (Ctrl Is VCInfo.Ctrl) Then
                    VCInfo.DoValidate()
                    Exit Sub
                End If
            Next
        End Sub

		Private Sub Cmb_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim Ctrl As Control = TryCast(sender, Control)
            If Ctrl IsNot Nothing Then
                ' Get the corresponding validation control info...
                Dim VCInfo As ValidationControlInfo = TryCast(Ctrl.Tag, ValidationControlInfo)
                If VCInfo IsNot Nothing Then
                    ' Now carry out standard control TextChanged event processing...
                    VCInfo.DoValidate()
                End If
            End If
        End Sub

		Private Sub Ctrl_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
            Dim Ctrl As Control = TryCast(sender, Control)
            If Ctrl IsNot Nothing Then
                ' Get the corresponding validation control info...
                Dim VCInfo As ValidationControlInfo = TryCast(Ctrl.Tag, ValidationControlInfo)
                If VCInfo IsNot Nothing Then
                    ' Each info type decides which keys to suppress; the base version lets all
                    ' keys through.
                    VCInfo.DoKeyPress(Ctrl, e)
                End If
            End If
        End Sub

        Private Sub Ctrl_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim Ctrl As Control = TryCast(sender, Control)
            If Ctrl IsNot Nothing Then
                ' Get the corresponding validation control info...
                Dim VCInfo As ValidationControlInfo = TryCast(Ctrl.Tag, ValidationControlInfo)
                If VCInfo IsNot Nothing Then
                    ' Now carry out standard control TextChanged event processing...
                    VCInfo.DoValidate()
                End If
            End If
        End Sub

        Private Sub Ctrl_Leave(ByVal sender As Object, ByVal e As EventArgs)
            Dim Ctrl As Control = TryCast(sender, Control)
            If Ctrl IsNot Nothing Then
                ' Get the corresponding validation control info...
                Dim VCInfo As ValidationControlInfo = TryCast(Ctrl.Tag, ValidationControlInfo)

                ' Assigning Text fires TextChanged only when trimming actually changes it, and
                ' that runs DoValidate. The IsValid test below therefore sees the trimmed text,
                ' not the text the user left behind.
                If VCInfo.AutoTrim Then
                    Ctrl.Text = Ctrl.Text.Trim()
                End If

                If VCInfo.IsValid Then
                    ' Leave formatting runs only on text that is valid at that moment. If it
                    ' changes the text, TextChanged validates the control again.
                    VCInfo.DoOnLeaveFormatting()
                End If
            End If
		End Sub
		
		#End Region
		
		#Region "ValidationControlInfo classes"

		Private MustInherit Class ValidationControlInfo
			Public Validator As FormValidator
			Public Ctrl As Control
			Public OriginalColor As Color
			Public AutoTrim As Boolean
			Public IsValid As Boolean

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control)
				Me.Validator = Validator
				Me.Ctrl = Ctrl
				' The color is captured when the info is built, before the initial text is set.
				' Any BackColor the app sets later is replaced on the next validation pass and
				' again by RemoveControl.
				Me.OriginalColor = Ctrl.BackColor
				Me.AutoTrim = False
				' The control starts invalid until the first DoValidate, which AddControl runs as
				' its last step.
				Me.IsValid = False
			End Sub

			''' <summary>
			''' This function returns whether or not the data in the control associated with this
			''' ValidationControlInfo is valid
			''' </summary>
			''' <param name="Ctrl">The control to be validated</param>
			''' <returns>true if the control is valid, false otherwise</returns>
			Public Overridable Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Subclasses that do not override this are always invalid.
				Return False
			End Function

			''' <summary>
			''' This function reformats the text in the control at the point when the control
			''' leaves focus.  This function returns whether or not the text in the control
			''' has been reformatted.
			''' </summary>
			''' <param name="Ctrl">The control to be reformatted</param>
			''' <returns>true if the control's text was changed, false otherwise</returns>
			Public Overridable Function PerformOnLeaveFormatting(ByVal Ctrl As Control) As Boolean
				Return False
			End Function

			''' <summary>
			''' Action function: validate control, set display info and notify derived class
			''' </summary>
			Public Sub DoValidate()
				' Check our text content...
				Me.IsValid = PerformValidation(Me.Ctrl)

				' Set the background color of the control...
				If (Me.IsValid Or (InvalidBackColor = Color.Empty)) Then
					' Valid controls go back to the color captured at construction, not to
					' whatever color they had just before.
					Ctrl.BackColor = OriginalColor
				Else
					Ctrl.BackColor = InvalidBackColor
				End If

				' Notify the validator of the change to the control's validation...
				Me.Validator.FireControlValidated(Me)
			End Sub

			''' <summary>
			''' Action function: controls on leave formatting
			''' </summary>
			Public Sub DoOnLeaveFormatting()
				' The changed-or-not result is not used here. Any text change the formatter makes
				' is revalidated through TextChanged.
				PerformOnLeaveFormatting(Ctrl)
			End Sub
			
			''' <summary>
			''' Process a KeyPress event to trap non-valid input.
			''' </summary>
			''' <param name="Ctrl">The contol received the event.</param>
			''' <param name="e">The KeyPressEvent args</param>
			''' <remarks>Some controls are best validated by monitoring and preventing invalid characters as 
			''' they're entered, this function allows for this.</remarks>
			Public Overridable Sub DoKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
			End Sub
		End Class

		Private Class NotBlankValidationControlInfo
			Inherits ValidationControlInfo

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, Optional ByVal MaxLength As Integer = -1)
				MyBase.New(Validator, Ctrl)

				' AddNotBlank never passes MaxLength, so it stays -1 and the control's MaxLength
				' is left untouched.
				If MaxLength >= 0 Then
					Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
					If TxtBox IsNot Nothing Then
						TxtBox.MaxLength = MaxLength
					End If
				End If

				' Trimming on Leave removes stray spaces, and the resulting TextChanged
				' revalidates the control.
				Me.AutoTrim = True
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Check the text to see if it is valid...
				Dim result As Boolean = False

				If TypeOf Ctrl Is ComboBox Then
					' For a ComboBox, only a selected item counts. Text typed into the edit part
					' is not considered.
					result = (DirectCast(Ctrl, ComboBox).SelectedIndex > -1)
				Else
					' Trimming makes whitespace-only text count as blank.
					result = (Not [String].IsNullOrEmpty(Ctrl.Text.Trim()))
				End If

				Return result
			End Function
		End Class

		Private Class IntegerValidationControlInfo
			Inherits ValidationControlInfo

			''' <summary>The length of the largest accepted value... the negative</summary>
			Public ReadOnly MaxAcceptedValueLength As Integer = Math.Max([Int32].MaxValue.ToString().Length, [Int32].MinValue.ToString().Length)
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MinValue As Integer
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MaxValue As Integer
			''' <summary>Allow zero, if true then zero is always allowed valid, if false zero is checked against min/max value</summary>
			Protected AlwaysAllowZero As Boolean
			''' <summary>Allow Blank, if true then blank is always allowed valid, if false blank is always invalid</summary>
			Protected AllowBlank As Boolean

			''' <summary>
			''' Unlike the other numeric types, the length limit here is fixed rather than taken
			''' from the bounds.
			''' </summary>
			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Validator, Ctrl)
				Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
				If TxtBox IsNot Nothing Then TxtBox.MaxLength = Me.MaxAcceptedValueLength

				Me.MinValue = MinValue
				Me.MaxValue = MaxValue
				Me.AlwaysAllowZero = AlwaysAllowZero
				Me.AllowBlank = AllowBlank
			End Sub

			''' <summary>
			''' No keys are filtered; TryParse rejects anything that is not a whole number.
			''' </summary>
			Public Overrides Sub DoKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Test the string to see if it is valid
				' Use validator patterns...
				If [String].IsNullOrEmpty(Ctrl.Text) Then
					' Only a truly empty string counts as blank. Whitespace-only text goes on to
					' TryParse and fails even when AllowBlank is set.
					Return Me.AllowBlank
				End If

				Dim Value As Integer
				' AlwaysAllowZero only widens the range. For example, with MinValue 1, MaxValue
				' 100 and AlwaysAllowZero, "0" is valid, "50" is valid and "-5" is not.
				If Int32.TryParse(Ctrl.Text, Value) Then
					' Check value is within range of acceptable values...
					If (Me.MinValue <= Value) AndAlso (Value <= Me.MaxValue) Then
						Return True
					ElseIf Me.AlwaysAllowZero AndAlso (Value = 0) Then
						Return True
					Else
						Return False
					End If
				Else
					Return False
				End If
			End Function
		End Class

		Private Class UIntegerValidationControlInfo
			Inherits ValidationControlInfo
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MinValue As UInt32
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MaxValue As UInt32
			''' <summary>Allow zero, if true then zero is always allowed valid, if false zero is checked against min/max value</summary>
			Protected AlwaysAllowZero As Boolean
			''' <summary>Allow Blank, if true then blank is always allowed valid, if false blank is always invalid</summary>
			Protected AllowBlank As Boolean

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal MinValue As UInt32, ByVal MaxValue As UInt32, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Validator, Ctrl)
				Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
				If TxtBox IsNot Nothing Then
					Dim max As Integer = 0
					Dim val As Integer
					' MaxLength is the longer digit count of the two bounds. For example, MinValue
					' 0 and MaxValue 250 give 3, so a fourth digit cannot be typed.
					val = MinValue.ToString().Length
					If val > max Then max = val
					val = MaxValue.ToString().Length
					If val > max Then max = val
					TxtBox.MaxLength = max
				End If
        		
				Me.MinValue = MinValue
				Me.MaxValue = MaxValue
				Me.AlwaysAllowZero = AlwaysAllowZero
				Me.AllowBlank = AllowBlank
			End Sub

			Public Overrides Sub DoKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
                ' Handled = True drops the character; control characters such as backspace still
                ' pass. Pasted text never goes through this filter, which is why PerformValidation
                ' checks the text again.
                e.Handled = ((Not Char.IsControl(e.KeyChar)) AndAlso (Not Char.IsDigit(e.KeyChar)))
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Test the string to see if it is valid
				' Use validator patterns...
				If [String].IsNullOrEmpty(Ctrl.Text) Then
					Return Me.AllowBlank
				End If

				Dim test As String = Ctrl.Text
				' The pattern check runs first so that CUInt is reached only for text the pattern
				' accepts. CUInt throws, rather than returning a flag, on text it cannot convert.
				If Not Regex.IsMatch(test, RegExPatterns.NotNegativeNumber) Then Return False
				Dim Value As UInt32
				Try
					Value = CUInt(test)
				Catch ex As OverflowException
					Return False
				End Try
				' Check value is within range of acceptable values...
				If (Me.MinValue <= Value) AndAlso (Value <= Me.MaxValue) Then
					Return True
				ElseIf Me.AlwaysAllowZero AndAlso (Value = 0) Then
					Return True
				Else
					Return False
				End If
			End Function
		End Class

		Private Class LongValidationControlInfo
			Inherits ValidationControlInfo
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MinValue As Int64
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MaxValue As Int64
			''' <summary>Allow zero, if true then zero is always allowed valid, if false zero is checked against min/max value</summary>
			Protected AlwaysAllowZero As Boolean
			''' <summary>Allow Blank, if true then blank is always allowed valid, if false blank is always invalid</summary>
			Protected AllowBlank As Boolean

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal MinValue As Int64, ByVal MaxValue As Int64, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Validator, Ctrl)
				Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
				If TxtBox IsNot Nothing Then
					Dim max As Integer = 0
					Dim val As Integer
					' MaxLength is the longer text length of the two bounds. For example, MinValue
					' 0 and MaxValue 99999 give 5.
					val = MinValue.ToString().Length
					If val > max Then max = val
					val = MaxValue.ToString().Length
					If val > max Then max = val
					TxtBox.MaxLength = max
				End If
        		
				Me.MinValue = MinValue
				Me.MaxValue = MaxValue
				Me.AlwaysAllowZero = AlwaysAllowZero
				Me.AllowBlank = AllowBlank
			End Sub

			Public Overrides Sub DoKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
                ' Only digits, control characters and, when MinValue is negative, the minus sign
                ' are let through; pasted text skips this filter and is caught by PerformValidation.
                e.Handled = ((Not Char.IsControl(e.KeyChar)) AndAlso (Not Char.IsDigit(e.KeyChar)) AndAlso Not (e.KeyChar = "-"c AndAlso Me.MinValue < 0))
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Test the string to see if it is valid
				' Use validator patterns...
				If [String].IsNullOrEmpty(Ctrl.Text) Then
					Return Me.AllowBlank
				End If

				Dim test As String = Ctrl.Text
				' TryParse accepts an optional leading sign and returns False, rather than
				' throwing, on text it cannot convert.
				Dim Value As Int64
				If Not Int64.TryParse(test, Value) Then Return False
				' Check value is within range of acceptable values...
				If (Me.MinValue <= Value) AndAlso (Value <= Me.MaxValue) Then
					Return True
				ElseIf Me.AlwaysAllowZero AndAlso (Value = 0) Then
					Return True
				Else
					Return False
				End If
			End Function
		End Class

		Private Class ULongValidationControlInfo
			Inherits ValidationControlInfo
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MinValue As UInt64
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MaxValue As UInt64
			''' <summary>Allow zero, if true then zero is always allowed valid, if false zero is checked against min/max value</summary>
			Protected AlwaysAllowZero As Boolean
			''' <summary>Allow Blank, if true then blank is always allowed valid, if false blank is always invalid</summary>
			Protected AllowBlank As Boolean

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal MinValue As UInt64, ByVal MaxValue As UInt64, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Validator, Ctrl)
				Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
				If TxtBox IsNot Nothing Then
					Dim max As Integer = 0
					Dim val As Integer
					' MaxLength is the longer digit count of the two bounds. For example, MinValue
					' 10 and MaxValue 5000 give 4.
					val = MinValue.ToString().Length
					If val > max Then max = val
					val = MaxValue.ToString().Length
					If val > max Then max = val
					TxtBox.MaxLength = max
				End If
        		
				Me.MinValue = MinValue
				Me.MaxValue = MaxValue
				Me.AlwaysAllowZero = AlwaysAllowZero
				Me.AllowBlank = AllowBlank
			End Sub

			Public Overrides Sub DoKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
                ' Only digits and control characters are let through; pasted text skips this
                ' filter and is caught by PerformValidation.
                e.Handled = ((Not Char.IsControl(e.KeyChar)) AndAlso (Not Char.IsDigit(e.KeyChar)))
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Test the string to see if it is valid
				' Use validator patterns...
				If [String].IsNullOrEmpty(Ctrl.Text) Then
					Return Me.AllowBlank
				End If

				Dim test As String = Ctrl.Text
				' The pattern check runs first so that CULng is reached only for text the pattern
				' accepts. CULng throws on text it cannot convert.
				If Not Regex.IsMatch(test, RegExPatterns.NotNegativeNumber) Then Return False
				Dim Value As UInt64
				Try
					Value = CULng(test)
				Catch ex As OverflowException
					Return False
				End Try
				' Check value is within range of acceptable values...
				If (Me.MinValue <= Value) AndAlso (Value <= Me.MaxValue) Then
					Return True
				ElseIf Me.AlwaysAllowZero AndAlso (Value = 0) Then
					Return True
				Else
					Return False
				End If
			End Function
		End Class

		Private Class DoubleValidationControlInfo
			Inherits ValidationControlInfo
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MinValue As Double
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MaxValue As Double
			''' <summary>Allow zero, if true then zero is always allowed valid, if false zero is checked against min/max value</summary>
			Protected AlwaysAllowZero As Boolean
			''' <summary>Allow Blank, if true then blank is always allowed valid, if false blank is always invalid</summary>
			Protected AllowBlank As Boolean

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal MinValue As Double, ByVal MaxValue As Double, ByVal MaxLength As Integer, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Validator, Ctrl)
				Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
				If TxtBox IsNot Nothing Then TxtBox.MaxLength = MaxLength
        		
				Me.MinValue = MinValue
				Me.MaxValue = MaxValue
				Me.AlwaysAllowZero = AlwaysAllowZero
				Me.AllowBlank = AllowBlank
			End Sub

			''' <summary>
			''' No keys are filtered; TryParse decides validity, which allows signs, decimal
			''' separators and exponents.
			''' </summary>
			Public Overrides Sub DoKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Check the text to see if it is valid...
				If [String].IsNullOrEmpty(Ctrl.Text) Then
					Return Me.AllowBlank
				End If

				Dim Value As Double
				' Parsing uses the current culture's separators, so the same text can pass on one
				' machine and fail on another. "NaN" parses but fails every comparison below,
				' including the zero test, so it is invalid.
				If Double.TryParse(Ctrl.Text, Value) Then
					If (Me.MinValue <= Value) AndAlso (Value <= Me.MaxValue) Then
						Return True
					ElseIf Me.AlwaysAllowZero AndAlso (Value = 0) Then
						Return True
					Else
						Return False
					End If
				Else
					Return False
				End If
			End Function
		End Class

		Private Class IPAddressValidationControlInfo
			Inherits ValidationControlInfo
			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control)
				MyBase.New(Validator, Ctrl)
				Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
				' 15 characters fits four groups of three digits and three dots (4 × 3 + 3 = 15).
				If TxtBox IsNot Nothing Then TxtBox.MaxLength = 15

				' Surrounding spaces are removed when focus leaves; the resulting TextChanged then
				' validates the trimmed text.
				Me.AutoTrim = True
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				If [String].IsNullOrEmpty(Ctrl.Text) Then
					' There is no AllowBlank option for addresses; empty text is always invalid.
					Return False 'IP Address can't be empty
				End If

				' Check the value to make sure it is valid...
				Dim Value As String = Ctrl.Text
				' The ignored characters are stripped from a local copy only; the control keeps
				' what the user typed.
				Value = Regex.Replace(Value, RegExPatterns.ValidateIPAddressIgnorePattern, "")

				Dim Match As Match = Regex.Match(Value, RegExPatterns.ValidateIPAddressPattern)
				If Not Match.Success Then
					Return False
				ElseIf Match.Value <> Value Then
					Return False
				End If


				Try
					' This is a round trip: the text is parsed and written back in IPAddress's own
					' form, and that form must pass the same whole-string match again. Ctrl.Text
					' itself is never changed here.
					Value = IPAddress.Parse(Value).ToString()
				Catch ex As Exception
					Value = ""
				End Try
				Match = Regex.Match(Value, RegExPatterns.ValidateIPAddressPattern)
				If Not Match.Success Then
					Return False
				ElseIf Match.Value <> Value Then
					Return False
				End If

				Return True
			End Function
		End Class

		Private Class DateValidationControlInfo
			Inherits ValidationControlInfo
			''' <summary>
			''' This is computed per instance from current-culture text, so the limit follows the
			''' machine's date format.
			''' </summary>
			Public ReadOnly MaxAcceptedValueLength As Integer = Math.Max(Date.MaxValue.ToString().Length, Date.MinValue.ToString().Length)
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MinValue As Date
			''' <summary>Limits are the minimum and maximum allowable values</summary>
			Protected MaxValue As Date
			''' <summary>Allow Blank, if true then blank is always allowed valid, if false blank is always invalid</summary>
			Protected AllowBlank As Boolean

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal MinValue As Date, ByVal MaxValue As Date, ByVal AllowBlank As Boolean)
				MyBase.New(Validator, Ctrl)
				Dim TxtBox As TextBox = TryCast(Ctrl, TextBox)
				If TxtBox IsNot Nothing Then TxtBox.MaxLength = Me.MaxAcceptedValueLength
        		
				Me.MinValue = MinValue
				Me.MaxValue = MaxValue
				Me.AllowBlank = AllowBlank
			End Sub

			Public Overrides Sub DoKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' Test the string to see if it is valid
				' Use validator patterns...
				If [String].IsNullOrEmpty(Ctrl.Text) Then
					Return Me.AllowBlank
				End If

				Dim Value As Date
				' TryParse uses the current culture, the same one InitValue.ToString used in
				' AddDate, so a Date passed in as the initial value parses back. The comparison
				' includes the time of day, so a MaxValue at midnight rejects later times on that
				' same day.
				If Date.TryParse(Ctrl.Text, Value) Then
					' Check value is within range of acceptable values...
					If (Me.MinValue <= Value) AndAlso (Value <= Me.MaxValue) Then
						Return True
					Else
						Return False
					End If
				Else
					Return False
				End If
			End Function
		End Class

		Private Class CustomRegExValidationControlInfo
			Inherits ValidationControlInfo
			Protected Pattern As String

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal Pattern As String)
				MyBase.New(Validator, Ctrl)
				' The pattern is stored as text and passed to the shared Regex methods on every
				' validation pass.
				Me.Pattern = Pattern
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				' IsMatch succeeds when the pattern matches anywhere in the text, so a pattern has
				' to be anchored to cover the whole value. Empty text gets no blank shortcut and
				' goes straight to the pattern.
				Return Regex.IsMatch(Ctrl.Text, Me.Pattern)
			End Function
		End Class

		Private Class CustomValidationControlInfo
			Inherits ValidationControlInfo
			Protected validateFunc As CustomValidator
			Protected reformatFunc As CustomReformatter

			Public Sub New(ByVal Validator As FormValidator, ByVal Ctrl As Control, ByVal ValidatorDelegate As CustomValidator, ByVal ReformatterDelegate As CustomReformatter)
				MyBase.New(Validator, Ctrl)
				Me.validateFunc = ValidatorDelegate
				Me.reformatFunc = ReformatterDelegate
			End Sub

			Public Overrides Function PerformValidation(ByVal Ctrl As Control) As Boolean
				If Me.validateFunc IsNot Nothing Then
					' This delegate is called on every TextChanged and SelectedIndexChanged, and
					' once while the control is being added.
					Return Me.validateFunc(Ctrl)
				Else
					Return True
				End If
			End Function

			Public Overrides Function PerformOnLeaveFormatting(ByVal Ctrl As Control) As Boolean
				If Me.reformatFunc IsNot Nothing Then
					Return Me.reformatFunc(Ctrl)
				Else
					' With no reformatter this still reports True; DoOnLeaveFormatting ignores the
					' value either way.
					Return True
				End If
			End Function
		End Class

		#End Region
	End Class
	
End Namespace
