Imports Microsoft.ClearScript.Windows

Public Class clsHostWindow
    Implements IHostWindow

    ''' <summary>
    ''' Always IntPtr.Zero, so script dialogs get no owner window.
    ''' </summary>
    Public ReadOnly Property OwnerHandle As System.IntPtr Implements IHostWindow.OwnerHandle
        Get
            'Implement this property to return the handle of the owner window For your host environment.
            'For example, a windows Forms application could return its MainWindowHandle value here.
            Return IntPtr.Zero
        End Get
    End Property

    ''' <summary>
    ''' Empty, so enable and disable requests from the script engine leave every other window
    ''' unchanged.
    ''' </summary>
    Public Sub EnableModeless(enable As Boolean) Implements IHostWindow.EnableModeless

        'For example, a windows Forms application could disable/enable Application.OpenForms all wpf applications
        'could disable/enable System.Windows.Application.Current.Windows.

    End Sub

End Class
