' Runs the program on the Visual Basic application framework: Main builds a ControlApp and calls
' Run, and the framework then calls OnInitialize, OnStartup, the splash and main form overrides,
' and OnUnhandledException when an error goes unhandled. The constructor sets single-instance,
' visual style, settings-save and shutdown behaviour before Run starts.
#Region "Imports"

Imports RenleTro.Logger.AppLogger


#End Region

Friend Class ControlApp
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

#Region "Fields"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Windows Forms needs STAThread here. Run hands control to the framework and returns only when
    ''' the application shuts down.
    ''' </summary>
    <STAThread()> _
Public Shared Sub Main(ByVal e As String())
        Dim app As New ControlApp()
        app.Run(e)
    End Sub


    Public Sub New()
        MyBase.New(Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)

        Me.EnableVisualStyles = True
        ' With single instance on, a second launch passes its command line to the copy that is
        ' already running instead of opening another window.
        Me.IsSingleInstance = True

        Me.SaveMySettingsOnExit = True

        ' The application ends when frmMain, the form built in OnCreateMainForm, closes, even if
        ' other forms are still open.
        Me.ShutdownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    ''' <summary>
    ''' True while a debugger (the IDE) runs the program.
    ''' </summary>
    Public Shared Function RunningInIDE() As Boolean
        Return Debugger.IsAttached
    End Function

    Public Shared Function Is64BitProcess() As Boolean
        ' Pointers are 8 bytes in a 64-bit process and 4 bytes in a 32-bit one.
        Return (IntPtr.Size = 8)
    End Function

    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = New frmMain()
    End Sub

    Protected Overrides Sub OnCreateSplashScreen()
        ' The splash stays up for at least 2000 ms, even if the main form is ready sooner.
        Me.MinimumSplashScreenDisplayTime = 2000
        Me.SplashScreen = New GardeNix.frmSplash
    End Sub
    Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) _
                          As Boolean

        System.Threading.Thread.CurrentThread.Name = "MainStartup"

        ' it prolly makes sense to set this early; no need to adjust processor
        ' affinity when we just get scheduled onto a different processor
          System.Diagnostics.Process.GetCurrentProcess.ProcessorAffinity = New IntPtr(1)

        Return MyBase.OnInitialize(commandLineArgs)
    End Function

    Protected Overrides Function OnStartup(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean

        ' Upgrade brings in user settings stored by an earlier install. Setting and saving the
        ' flag straight away means this happens only on a start where the flag still reads False.
        If Not My.Settings.SettingsUpgraded Then
            My.Settings.Upgrade()
            My.Settings.SettingsUpgraded = True
            My.Settings.Save()
        End If

        Return MyBase.OnStartup(e)
    End Function

    ' *******************************************************************************
    ' display unhandled exceptions 
    ' *******************************************************************************
    Protected Overrides Function OnUnhandledException(ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) As Boolean
        MessageBox.Show("An unhandled exception has occurred: " & e.Exception.Message, _
                        "Unhandled Exception", _
                       MessageBoxButtons.OK, _
                       MessageBoxIcon.Error)
        ' The base call raises the framework's UnhandledException event, and its return value
        ' tells the framework whether the error counts as handled.
        Return MyBase.OnUnhandledException(e)

    End Function

#End Region
End Class
