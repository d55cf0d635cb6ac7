' Stand-in for the VB6 migration support library that the translated files import (not served by
' NuGet): the members that CRLDR80 calls, doing VB6's work through Microsoft.VisualBasic and Windows
' Forms. Sizes are in twips, 15 to a pixel, as VB6 gave them.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace VBLibrary

    Friend Module Twips
        Public Const POR_PIXEL As Integer = 15

        Public Function ParaTwips(ByVal pixels As Integer) As Integer
            Return pixels * POR_PIXEL
        End Function

        Public Function ParaPixels(ByVal twips As Integer) As Integer
            Return twips \ POR_PIXEL
        End Function
    End Module

    <AttributeUsage(AttributeTargets.Class)>
    Public Class VB6AnnotationAttribute
        Inherits Attribute
        Public Property GlobalClass As Boolean
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class VB6ObjectAttribute
        Inherits Attribute
        Public ReadOnly Property ProgId As String
        Public Sub New(ByVal progId As String)
            Me.ProgId = progId
        End Sub
    End Class

    Public Module VisualBasic6_Support
        ''' <summary>Nothing to set up here: Microsoft.VisualBasic and Windows Forms need no start.</summary>
        Public Sub EnsureVB6LibraryInitialization()
        End Sub
    End Module

    Public Class VB6Form
        Inherits Form

        ''' <summary>Raised as the form closes; a Cancel other than 0 keeps it open.</summary>
        Public Event Unload(ByRef Cancel As Short)

        Public Property ObjectIsInitializing As Boolean

        Protected Overridable Sub InitializeComponents()
        End Sub

        Public Property MaxButton As Boolean
            Get
                Return MaximizeBox
            End Get
            Set(ByVal value As Boolean)
                MaximizeBox = value
            End Set
        End Property

        Public Property MinButton As Boolean
            Get
                Return MinimizeBox
            End Get
            Set(ByVal value As Boolean)
                MinimizeBox = value
            End Set
        End Property

        Public Property Caption As String
            Get
                Return Text
            End Get
            Set(ByVal value As String)
                Text = value
            End Set
        End Property

        Public Property MousePointer As VBRUN.MousePointerConstants
            Get
                Return If(Cursor Is Cursors.WaitCursor, VBRUN.MousePointerConstants.vbHourglass, VBRUN.MousePointerConstants.vbDefault)
            End Get
            Set(ByVal value As VBRUN.MousePointerConstants)
                Cursor = If(value = VBRUN.MousePointerConstants.vbHourglass, Cursors.WaitCursor, Cursors.Default)
            End Set
        End Property

        Public Shadows Property Width As Integer
            Get
                Return ParaTwips(MyBase.Width)
            End Get
            Set(ByVal value As Integer)
                MyBase.Width = ParaPixels(value)
            End Set
        End Property

        Public ReadOnly Property ScaleWidth As Integer
            Get
                Return ParaTwips(ClientSize.Width)
            End Get
        End Property

        Public ReadOnly Property ScaleHeight As Integer
            Get
                Return ParaTwips(ClientSize.Height)
            End Get
        End Property

        ''' <summary>0 brings the form to the front, any other position sends it to the back.</summary>
        Public Sub ZOrder(ByVal Position As Integer)
            If Position = 0 Then BringToFront() Else SendToBack()
        End Sub

        ''' <summary>Modal 1 shows the form as a dialog; 0 shows it and returns.</summary>
        Public Overloads Sub Show(ByVal Modal As Integer, ByVal OwnerForm As Object)
            If Modal = 1 Then
                ShowDialog(TryCast(OwnerForm, IWin32Window))
            Else
                Show(TryCast(OwnerForm, IWin32Window))
            End If
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            Dim Cancel As Short = 0
            RaiseEvent Unload(Cancel)
            e.Cancel = Cancel <> 0
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    ''' <summary>A list box whose Width and Height, as Form_Resize sets them, are in twips.</summary>
    Public Class VB6ListBox
        Inherits ListBox

        Public Sub Clear()
            Items.Clear()
        End Sub

        ''' <summary>Adds the item at Index, or at the end when Index is -1.</summary>
        Public Sub AddItem(ByVal Item As String, ByVal Index As Integer)
            If Index < 0 Then Items.Add(Item) Else Items.Insert(Index, Item)
        End Sub

        Public Shadows Property Width As Integer
            Get
                Return ParaTwips(MyBase.Width)
            End Get
            Set(ByVal value As Integer)
                MyBase.Width = ParaPixels(value)
            End Set
        End Property
        Public Shadows Property Height As Integer
            Get
                Return ParaTwips(MyBase.Height)
            End Get
            Set(ByVal value As Integer)
                MyBase.Height = ParaPixels(value)
            End Set
        End Property
    End Class

    ''' <summary>A button whose Left and Top, as Form_Resize sets them, are in twips.</summary>
    Public Class VB6CommandButton
        Inherits Button

        Public Shadows Property Left As Integer
            Get
                Return ParaTwips(MyBase.Left)
            End Get
            Set(ByVal value As Integer)
                MyBase.Left = ParaPixels(value)
            End Set
        End Property
        Public Shadows Property Top As Integer
            Get
                Return ParaTwips(MyBase.Top)
            End Get
            Set(ByVal value As Integer)
                MyBase.Top = ParaPixels(value)
            End Set
        End Property
    End Class

    Namespace VBRUN
        Public Enum MousePointerConstants
            vbDefault = 0
            vbHourglass = 11
        End Enum
    End Namespace

    Public Module VB6Methods

        ''' <summary>Open files by number, read as VB6 read them: Windows-1252, shared for reading.</summary>
        Private ReadOnly mArquivos As New Dictionary(Of Integer, StreamReader)

        Public Function Len6(ByVal Expression As Object) As Integer
            Return Len(CStr(Expression))
        End Function

        ''' <summary>
        ''' DayOfWeek and WeekOfYear are ignored here. Week-dependent styles therefore use
        ''' Microsoft.VisualBasic's defaults rather than the values passed, which VB6's Format would
        ''' honor.
        ''' </summary>
        Public Function Format6(ByVal Expression As Object, ByVal Style As String, ByVal DayOfWeek As Integer, ByVal WeekOfYear As Integer) As String
            Return Format(Expression, Style)
        End Function

        Public Function String6(ByVal Number As Integer, ByVal Character As String) As String
            Return StrDup(Number, Character)
        End Function

        Public Function Str6(ByVal Number As Object) As String
            Return Str(Number)
        End Function

        ''' <summary>Closes the form, which raises its Unload event first.</summary>
        Public Sub Unload6(ByVal Form As Form)
            Form.Close()
        End Sub

        Public Sub DoEvents6()
            Application.DoEvents()
        End Sub

        ''' <summary>The file's name when it exists, else "".</summary>
        Public Function Dir6(ByVal PathName As String, ByVal Attributes As FileAttribute) As String
            ' Attributes is ignored, and PathName is tested as one literal path. A wildcard
            ' pattern gives "" here, where VB6's Dir returns the first file that matches.
            Return If(File.Exists(PathName), Path.GetFileName(PathName), "")
        End Function

        ''' <summary>
        ''' RangeNumber is ignored and numbering starts at 1, where VB6's FreeFile with 1 gives
        ''' numbers from 256 up.
        ''' </summary>
        Public Function FreeFile6(ByVal RangeNumber As Integer) As Short
            Dim n As Short = 1
            While mArquivos.ContainsKey(n)
                n += 1S
            End While
            Return n
        End Function

        Public Sub FileOpen6(ByVal FileNumber As Integer, ByVal FileName As String, ByVal Mode As OpenMode, ByVal Access As OpenAccess, ByVal Share As OpenShare, ByVal RecordLength As Integer)
            ' Mode, Access, Share and RecordLength are ignored. Every file is opened for reading
            ' lines, a missing file throws, and nothing is ever created or written, unlike VB6's
            ' Open for Output or Append.
            Dim fs As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            mArquivos.Add(FileNumber, New StreamReader(fs, Encoding.GetEncoding(1252), False))
        End Sub

        Public Function EOF6(ByVal FileNumber As Integer) As Boolean
            Return mArquivos(FileNumber).EndOfStream
        End Function

        Public Function FileLineInput6(ByVal FileNumber As Integer) As String
            Return mArquivos(FileNumber).ReadLine()
        End Function

        ''' <summary>Closes the file; a number that is not open is left alone.</summary>
        Public Sub FileClose6(ByVal FileNumber As Integer)
            If mArquivos.ContainsKey(FileNumber) Then
                mArquivos(FileNumber).Dispose()
                mArquivos.Remove(FileNumber)
            End If
        End Sub

        Public Function IsNumeric6(ByVal Expression As Object) As Boolean
            Return IsNumeric(Expression)
        End Function

        Public Function IsDate6(ByVal Expression As Object) As Boolean
            Return IsDate(Expression)
        End Function

    End Module

    Public Module VB6ArrayMethods
        Public Function UBound6(ByVal Array As Array, ByVal Rank As Integer) As Integer
            Return UBound(Array, Rank)
        End Function

        Public Sub Erase6(Of T)(ByRef Array() As T)
            Array = Nothing
        End Sub
    End Module

    Public Module VB6VariantMethods
        Public Function IsNull6(ByVal Expression As Object) As Boolean
            Return IsDBNull(Expression)
        End Function
    End Module

End Namespace
