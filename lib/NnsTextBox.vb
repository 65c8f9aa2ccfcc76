Imports System.ComponentModel
Imports System.Globalization

Namespace NnsTextBox

    ''' <summary>
    ''' TextBox of the input forms. In DATE mode with NnsExitCheck it checks the date on leaving, puts
    ''' a date typed in another form into NnsFormat and shows NnsMsg when it is not one; NnsSelAll
    ''' selects all on entry; NnsNextFocus moves on with Enter.
    ''' </summary>
    Public Class NnsTextBox
        Inherits TextBox

        ''' <summary>Character input kind.</summary>
        Public Enum CHAR_MODE
            [DEFAULT]
        End Enum

        ''' <summary>What the box holds.</summary>
        Public Enum USE_MODE
            [DATE]
        End Enum

        Public Property NnsCharMode As CHAR_MODE
        Public Property NnsMode As USE_MODE
        Public Property NnsDecimal As Integer
        Public Property NnsDefault As String = ""
        Public Property NnsErrValue As Boolean
        ''' <summary>Check the value when leaving the box.</summary>
        Public Property NnsExitCheck As Boolean
        ''' <summary>Date format of the text; blank means yyyy/MM/dd (yyyyMMdd is the other one).</summary>
        Public Property NnsFormat As String = ""
        Public Property NnsMaxByte As Short
        Public Property NnsMaxValue As Decimal
        Public Property NnsMinValue As Decimal
        ''' <summary>Message shown when the exit check fails.</summary>
        Public Property NnsMsg As String = ""
        ''' <summary>Enter moves the focus to the next control.</summary>
        Public Property NnsNextFocus As Boolean
        Public Property NnsOnlyChar As String = ""
        ''' <summary>Select all the text on entry.</summary>
        Public Property NnsSelAll As Boolean
        Public Property Nnsﾏｲﾅｽ As Boolean

        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            MyBase.OnEnter(e)
            If NnsSelAll Then SelectAll()
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If NnsNextFocus AndAlso e.KeyCode = Keys.Enter AndAlso Parent IsNot Nothing Then
                e.SuppressKeyPress = True
                Parent.SelectNextControl(Me, True, True, True, True)
                Return
            End If
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnValidating(ByVal e As CancelEventArgs)
            MyBase.OnValidating(e)
            If NnsExitCheck AndAlso NnsMode = USE_MODE.DATE Then
                Dim strFormat As String = If(String.IsNullOrEmpty(NnsFormat), "yyyy/MM/dd", NnsFormat)
                Dim dtValue As DateTime
                If Not DateTime.TryParseExact(Text, strFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) Then
                    If DateTime.TryParse(Text, dtValue) Then
                        Text = dtValue.ToString(strFormat, CultureInfo.InvariantCulture)
                    Else
                        MessageBox.Show(NnsMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            End If
        End Sub

    End Class

End Namespace
