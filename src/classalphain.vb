' Holds settings for an alphanumeric entry prompt in public fields, and opens the entry form
' modally through showdialog.
#Region "Imports..."

Imports System.Drawing
Imports System.Windows.Forms

#End Region

Public Class classalphain
#Region "Constants..."

#End Region

#Region "Enums..."

    Public Enum alphainaction As Byte
        quit = 0
        enter = 1
        change = 2
    End Enum

    Public Enum enumentrytypes As Byte
        show = 0
        hide = 1
        reveallastchr = 2
    End Enum

    ''' <summary>
    ''' none has no initializer, so as the first member it is 0; the other members use the explicit
    ''' values shown.
    ''' </summary>
    Public Enum enumnetworkicon As Byte
        none
        white = 1
        whiteslashed = 5
        grey = 3
        greyslashed = 7
    End Enum

#End Region

    Public title As String
    Public caption As String
    Public text As String
    Public mintextlen As Integer
    Public maxtextlen As Integer
    Public action As alphainaction
    Public allowcase As Boolean
    Public lcase As Boolean
    Public note As String = ""
    Public allowrfid As Boolean
    Public allownull As Boolean = False
    Public allowfilerestricted As Boolean = True
    Public trimtrailingspaces As Boolean = True
    Public showchange As Boolean
    Public loggedinrfid As Boolean
    Public shownetworkicon As enumnetworkicon

    ''' <summary>
    ''' Defaults to show unless a caller sets another entry type.
    ''' </summary>
    Public entrytype As enumentrytypes = enumentrytypes.show

    Public headercolour As Color = colourandconnect.COLOUR_HEADER_SUCCESS

    ''' <summary>
    ''' Opens the default instance of frmOBDAREX_AlphaEntry modally and returns its DialogResult;
    ''' this method itself reads none of the fields above.
    ''' </summary>
    Public Function showdialog() As DialogResult

        Return frmOBDAREX_AlphaEntry.ShowDialog
    End Function

End Class
