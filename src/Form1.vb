''' <summary>
''' Converts raster files between ASCII grid and Idrisi formats from three buttons. Two buttons turn
''' an ASCII grid into an Idrisi .rst file, one storing floating-point values and one storing
''' integer values. The third button turns an Idrisi .rst or .img file into an ASCII grid. Each
''' handler follows the same path: pick the source with OpenFileDialog1 and the target with
''' SaveFileDialog1, where cancelling either dialog exits with nothing written. It then disables all
''' three buttons, calls AsciiGridObject, and reports the value count or the error in Label1. Both
''' dialogs are shared by the three handlers, so each handler sets its own Title and Filter before
''' showing them.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Converts an elevation grid, so cells are exported as Float to keep fractional heights.
    ''' </summary>
    Private Sub btnDmt2Rst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDmt2Rst.Click

        Dim sourceFile As String
        Dim destFile As String

        OpenFileDialog1.Title = "Open DEM ..."
        OpenFileDialog1.Filter = "Ascii grid (*.asc,*.txt)|*.txt;*.asc|All files (*.*)|*.*"

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            sourceFile = OpenFileDialog1.FileName
            Label1.Text = "Opened file: " & sourceFile
        Else
            Exit Sub
        End If

        SaveFileDialog1.Title = "Save DEM as Idrisi file (*.rst)"
        SaveFileDialog1.DefaultExt = ".rst"
        SaveFileDialog1.Filter = "Idrisi (*.rst)|*.rst|All files (*.*)|*.*"
        ' Passing Nothing to ChangeExtension strips the extension, so dem.asc is offered as dem,
        ' and DefaultExt then adds .rst when the user keeps that name.
        SaveFileDialog1.FileName = System.IO.Path.ChangeExtension(sourceFile, Nothing)

        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            destFile = SaveFileDialog1.FileName
            Label1.Text = "Output file: " & destFile
        Else
            Exit Sub
        End If

        Dim ascii As New AsciiGridObject
        Dim nbValues As Integer

        Label1.Text = "Converting file. Please wait .."
        ' Disabling every conversion button stops a second conversion from starting on the shared
        ' dialogs and label until this one ends; the Finally block re-enables them whether the
        ' export succeeded or threw.
        btnDmt2Rst.Enabled = False
        btnParcel2Rst.Enabled = False
        btnLs2Asc.Enabled = False

        Try
            ' The returned count of values is only used for the status message.
            nbValues = ascii.ExportAsciiGrid(sourceFile, destFile, AsciiGridObject.DataTypeEnum.Float)
            Label1.Text = "Conversion successful! (" & nbValues.ToString & " values)"
        Catch ex As Exception
            Label1.Text = "error when converting file"
            ' The exception text is shown to the user, and the handler carries on to Finally
            ' instead of letting the error leave the form.
            MsgBox(ex.Message)
        Finally
            btnDmt2Rst.Enabled = True
            btnParcel2Rst.Enabled = True
            btnLs2Asc.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the elevation handler, except parcel cells are exported as Int.
    ''' </summary>
    Private Sub btnParcel2Rst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnParcel2Rst.Click
        Dim destFile As String
        Dim sourceFile As String
        Dim nbValues As Integer = 0

        OpenFileDialog1.Title = "Open parcel ..."
        OpenFileDialog1.Filter = "Ascii grid (*.asc,*.txt)|*.txt;*.asc|All files (*.*)|*.*"

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            sourceFile = OpenFileDialog1.FileName
            Label1.Text = "Opened file: " & sourceFile
        Else
            Exit Sub
        End If

        SaveFileDialog1.Title = "Save parcel as Idrisi file (*.rst)"
        SaveFileDialog1.DefaultExt = ".rst"
        SaveFileDialog1.Filter = "Idrisi (*.rst)|*.rst|All files (*.*)|*.*"
        SaveFileDialog1.FileName = System.IO.Path.ChangeExtension(sourceFile, Nothing)

        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            destFile = SaveFileDialog1.FileName
            Label1.Text = "Output file: " & destFile
        Else
            Exit Sub
        End If

        Dim ascii As New AsciiGridObject

        Label1.Text = "Converting file. Please wait .."
        btnDmt2Rst.Enabled = False
        btnParcel2Rst.Enabled = False
        btnLs2Asc.Enabled = False

        Try
            ' Int is the only difference from the elevation conversion.
            nbValues = ascii.ExportAsciiGrid(sourceFile, destFile, AsciiGridObject.DataTypeEnum.Int)
            Label1.Text = "Conversion successful! (" & nbValues.ToString & " values)"
        Catch ex As Exception
            Label1.Text = "error when converting file"
            MsgBox(ex.Message)
        Finally
            btnDmt2Rst.Enabled = True
            btnParcel2Rst.Enabled = True
            btnLs2Asc.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Runs the reverse conversion, reading an Idrisi raster and writing an ASCII grid.
    ''' </summary>
    Private Sub btnLs2Asc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLs2Asc.Click
        Dim nbValues As Integer = 0
        Dim sourceFile As String
        Dim destFile As String

        OpenFileDialog1.Title = "Open Idrisi file ..."
        OpenFileDialog1.Filter = "Idrisi (*.rst,*.img)|*.rst;*.img|All files (*.*)|*.*"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            sourceFile = OpenFileDialog1.FileName
            Label1.Text = "Opened file: " & sourceFile
        Else
            Exit Sub
        End If

        SaveFileDialog1.Title = "Save as Ascii grid (*.asc)"
        SaveFileDialog1.DefaultExt = ".asc"
        ' Unlike the other two handlers, no FileName is proposed here, so the dialog keeps
        ' whatever name it last held.
        SaveFileDialog1.Filter = "Ascii grid (*.asc)|*.asc|All files (*.*)|*.*"

        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            destFile = SaveFileDialog1.FileName
            Label1.Text = "Output file: " & destFile
        Else
            Exit Sub
        End If

        Dim ascii As New AsciiGridObject

        Label1.Text = "Converting file. Please wait .."
        btnDmt2Rst.Enabled = False
        btnParcel2Rst.Enabled = False
        btnLs2Asc.Enabled = False
        Try
            ' The source is the Idrisi file and the destination is the ASCII grid, the opposite
            ' order from the two export handlers.
            nbValues = ascii.ImportFromIdrisi(sourceFile, destFile)
            Label1.Text = "Conversion successful! (" & nbValues.ToString & " values)"
        Catch ex As Exception
            Label1.Text = "error when converting file"
            MsgBox(ex.Message)
        Finally
            btnDmt2Rst.Enabled = True
            btnParcel2Rst.Enabled = True
            btnLs2Asc.Enabled = True
        End Try

    End Sub
End Class
