''' <summary>
''' A small menu: a title and a list of items, one of them current, drawn while shown.
''' </summary>
Public Class Menuz

    Public Class TMenuItem
        Public name As String
        Public text As String
    End Class

    Public bMenuON As Boolean = False

    Dim sTitle As String
    Dim items As New List(Of TMenuItem)
    Dim iActual As Integer = 0
    Dim widthCoef As Single = 1
    Dim heightCoef As Single = 1
    Dim pad As New XControls()

    Public Sub New(ByVal title As String)
        sTitle = title
    End Sub

    Public Sub addItem(ByVal name As String, ByVal text As String, ByVal value As String, ByVal description As String, ByVal hint As String, ByVal tag As Object)
        items.Add(New TMenuItem With {.name = name, .text = text})
    End Sub

    ''' <summary>
    ''' The coefficients scale the layout, made for 1280 x 720, to the screen.
    ''' </summary>
    Public Sub startUp(ByVal widthCoef As Single, ByVal heightCoef As Single)
        Me.widthCoef = widthCoef
        Me.heightCoef = heightCoef
    End Sub

    Public Sub Show()
        bMenuON = True
    End Sub

    Public Sub Hide()
        bMenuON = False
    End Sub

    ''' <summary>
    ''' Up and Down move through the items, wrapping at the ends. Returns True when Enter chooses
    ''' the current item.
    ''' </summary>
    Public Function keydown(ByVal key As Keys) As Boolean
        Select Case key
            Case Keys.Up
                iActual = (iActual + items.Count - 1) Mod items.Count
            Case Keys.Down
                iActual = (iActual + 1) Mod items.Count
            Case Keys.Enter
                Return True
        End Select
        Return False
    End Function

    Public Function actualItem() As TMenuItem
        Return items(iActual)
    End Function

    ''' <summary>
    ''' Read every tick: True when the pad's A button chooses the current item of the shown menu.
    ''' </summary>
    Public Function main_tick() As Boolean
        Dim bPressed = pad.isButtonJustPressed(pad.BUTTON_A, 0)
        Return bMenuON AndAlso bPressed
    End Function

    Public Sub Tick(ByVal g As GTA.Graphics)
        If Not bMenuON Then Exit Sub

        g.DrawText(sTitle, 100 * widthCoef, 100 * heightCoef)
        For i = 0 To items.Count - 1
            g.DrawText(If(i = iActual, "> ", "  ") + items(i).text, 100 * widthCoef, (130 + i * 25) * heightCoef)
        Next
    End Sub

End Class
