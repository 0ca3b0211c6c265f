' An image column whose cells draw an integer value as a horizontal green bar with an "N%" label.
' GetFormattedValue hands the grid a blank 1x1 bitmap, so the base image painting shows nothing.
' Paint then lets the base draw every part except the content foreground and draws the bar and
' text on top. A value that cannot be converted to Integer raises an exception that is swallowed,
' so only the base painting appears.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

''' <summary>
''' Main class that derives from DataGridViewImageColumn and sets the CellTemplate.
''' </summary>
Public Class DataGridViewProgressColumn
    Inherits DataGridViewImageColumn

    Public Sub New()
        Me.CellTemplate = New DataGridViewProgressCell()
    End Sub

End Class
''' <summary>
''' The main meat of the control. Derives from DataGridViewImageCell and does all the custom painting 
''' of the progress bars.
''' </summary>
Public Class DataGridViewProgressCell
    Inherits DataGridViewImageCell

    Dim emptyImage As Image

    Public Sub New()
        ' A 1x1 32bpp ARGB bitmap is transparent by default, so it serves as an invisible image
        ' for every cell.
        emptyImage = New Bitmap(1, 1, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Me.ValueType = GetType(Integer)
    End Sub

    Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, valueTypeConverter As TypeConverter, formattedValueTypeConverter As TypeConverter, context As DataGridViewDataErrorContexts) As Object
        ' Ignores the value entirely, so the grid never tries to render the integer as an image.
        Return emptyImage
    End Function

    Protected Overrides Sub Paint(g As System.Drawing.Graphics, clipBounds As System.Drawing.Rectangle, cellBounds As System.Drawing.Rectangle, rowIndex As Integer, cellState As System.Windows.Forms.DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As System.Windows.Forms.DataGridViewCellStyle, advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, paintParts As System.Windows.Forms.DataGridViewPaintParts)
        Try
            Dim progressVal As Integer = CInt(value)

            ' Treats the value as a percent, e.g. 45 becomes 0.45.
            Dim percentage As Single = (CSng(progressVal) / 100.0F)

            Dim foreColorBrush As Brush = New SolidBrush(cellStyle.ForeColor)

            MyBase.Paint(g, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, (paintParts And Not DataGridViewPaintParts.ContentForeground))

            ' Negative values skip the bar and label, leaving only the base painting.
            If percentage >= 0.0 Then
                Using barBrush As New SolidBrush(Color.FromArgb(203, 235, 108))
                    ' The bar is inset 5 pixels from the top and bottom; e.g. 0.45 in a
                    ' 200-pixel-wide cell gives 0.45*200-4 = 86 pixels.
                    g.FillRectangle(barBrush, cellBounds.X + 0, cellBounds.Y + 5, Convert.ToInt32(percentage * cellBounds.Width - 4), cellBounds.Height - 10)
                End Using
                Dim fix As Integer = 0
                ' When g_lang is 0 the label is drawn 2 pixels lower.
                If g_lang = 0 Then
                    fix = 2
                End If
                ' The label starts 24 pixels left of the cell's centre; e.g. X 0 and width 200
                ' give x = 76.
                g.DrawString(progressVal.ToString() & "%", cellStyle.Font, foreColorBrush, cellBounds.X + (cellBounds.Width / 2) - 24, cellBounds.Y + 5 + fix)
            End If
            foreColorBrush.Dispose()
        Catch ex As Exception
            ' There was a problem with the value; must not be a number    
        End Try

    End Sub

End Class
