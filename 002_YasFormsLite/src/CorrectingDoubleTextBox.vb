Option Explicit On

Imports System.ComponentModel

''' <summary>
''' This is a special-purpose validation-less textbox.
''' You may define a correction function of your choice in the delegate type Double2DoubleDelegate.
''' The textbox shows as content the value displayed as given by the following format string:<br/>
''' <code>#######0.##</code><br/>
''' While you type, no corrections are applied.
''' The textbox turns red if
''' the value has to be corrected (the original value is different from the corrected value).
''' The corrected value may be accessed by a property.
''' The original (uncorrected) value may be set.
''' </summary>
''' <remarks></remarks>
Public Class CorrectingDoubleTextBox  ' add to toolbox!

    Public Delegate Function Double2DoubleDelegate(ByVal x As Double) As Double

    Private _actualValue As Double = 0
    Private _corrector As Double2DoubleDelegate = AddressOf doubleIdentity

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Private Sub me_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        Try
            ' Unparseable text leaves _actualValue as it was, and markValidity then shows red.
            Dim d = Convert.ToDouble(Me.Text)
            'do actual copying of values here
            If _actualValue.ToString("#######0.##") <> Text Then
                _actualValue = d
            End If
        Catch ex As Exception
        End Try

        markValidity()
    End Sub

    Private Function doubleIdentity(ByVal x As Double) As Double
        Return x
    End Function

    Public ReadOnly Property CorrectedValue() As Double
        Get
            ' The corrector runs on every read and never replaces the stored value.
            Return _corrector.Invoke(_actualValue)
        End Get
    End Property
    Public Sub SetCorrected(ByVal d2dd As Double2DoubleDelegate)
        If d2dd Is Nothing Then
            _corrector = AddressOf doubleIdentity
        Else
            _corrector = d2dd
        End If
        markValidity()
    End Sub
    Public Property Value() As Double
        Get
            Return _actualValue
        End Get
        Set(ByVal Value As Double)
            _actualValue = Value
            Text = _actualValue.ToString("#######0.##")
        End Set
    End Property


    Public ReadOnly Property IsValid() As Boolean
        Get
            If Text = "" Then
                Return False
            End If
            Try
                ' Valid only when the text formats to the same two-decimal string as the stored
                ' value and the corrector moves that value by less than 1e-9.
                Return Convert.ToDouble(Text).ToString("#######0.##") = _actualValue.ToString("#######0.##") AndAlso Math.Abs(_actualValue - CorrectedValue) < 0.000000001
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Private Sub markValidity()
        ' Static, so the color seen on the first call, before any red, is kept and restored later.
        Static defaultColor As Color = ForeColor
        If IsValid() Then
            ForeColor = defaultColor
        Else
            ForeColor = Color.Red
        End If
    End Sub
End Class
