' A button column whose cells each carry an enabled flag; a disabled cell paints only a plain
' white background, so neither the button face nor its text shows. The column sets the custom cell
' as its template, so the cells it creates get this behaviour, and Clone carries the flag over to
' each copy.
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Extends the button column to hide the text of a disabled cell.
''' </summary>
Public Class DataGridViewDisableButtonColumn
    Inherits DataGridViewButtonColumn

    Public Sub New()
        Me.CellTemplate = New DataGridViewDisableButtonCell()
    End Sub

End Class

''' <summary>
''' Extends a button cell to hide the text of a disabled cell.
''' </summary>
Public Class DataGridViewDisableButtonCell
    Inherits DataGridViewButtonCell

    Private enabledValue As Boolean

    ''' <summary>
    ''' Typed as Object and converted with CBool in the setter, so any value CBool accepts can be
    ''' assigned; a value it cannot convert throws.
    ''' </summary>
    Public Property Enabled() As Object
        Get
            Return enabledValue
        End Get
        Set(value As Object)
            enabledValue = CBool(value)
        End Set
    End Property

    Public Overrides Function Clone() As Object
        ' The base Clone does not copy this class's own field, so the flag is copied explicitly
        ' below.
        Dim dataGridViewCell As DataGridViewDisableButtonCell = DirectCast(MyBase.Clone(), DataGridViewDisableButtonCell)
        dataGridViewCell.Enabled = Me.Enabled
        Return dataGridViewCell
    End Function

    Public Sub New()
        ' New cells start enabled, so they paint as normal buttons until told otherwise.
        Me.enabledValue = True
    End Sub

    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, elementState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
        If Not enabledValue Then
            ' A disabled cell fills its bounds with white only when the background part is
            ' requested; borders, selection colour and content are never drawn for it.
            If (paintParts And DataGridViewPaintParts.Background) = DataGridViewPaintParts.Background Then
                Dim cellBackground = New SolidBrush(Color.White)
                graphics.FillRectangle(cellBackground, cellBounds)
                cellBackground.Dispose()
            End If
        Else
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        End If
    End Sub

End Class
