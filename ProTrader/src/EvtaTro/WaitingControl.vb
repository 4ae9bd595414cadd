Namespace Global.EvtaTro.Tools.Common.UI.DevEx.Controls
''' <summary>
''' A small busy indicator: while animating it shows and steps through the images of imgList, one
''' every refreshRate milliseconds (with no images, a turning mark). It hides when stopped.
''' </summary>
Public Class WaitingControl
    Inherits Control

    Private ReadOnly mTimer As New Timer()
    Private mFrame As Integer

    ''' <summary>The name of the form the indicator belongs to.</summary>
    Public OwningForm As String
    Public imgList As ImageList

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        mTimer.Interval = 300
        AddHandler mTimer.Tick, Sub()
                                    mFrame += 1
                                    Invalidate()
                                End Sub
    End Sub

    ''' <summary>Milliseconds between two frames.</summary>
    Public Property refreshRate() As Short
        Get
            Return CShort(mTimer.Interval)
        End Get
        Set(ByVal value As Short)
            mTimer.Interval = Math.Max(1, CInt(value))
        End Set
    End Property

    Public Sub StartAnimation()
        mFrame = 0
        Visible = True
        mTimer.Start()
    End Sub

    Public Sub StopAnimation()
        mTimer.Stop()
        Visible = False
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If imgList IsNot Nothing AndAlso imgList.Images.Count > 0 Then
            e.Graphics.DrawImage(imgList.Images(mFrame Mod imgList.Images.Count), 0, 0)
        Else
            Using pen As New Pen(ForeColor, 2)
                e.Graphics.DrawArc(pen, 2, 2, Width - 5, Height - 5, (mFrame * 45) Mod 360, 270)
            End Using
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then mTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
