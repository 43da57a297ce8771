Option Explicit On

Imports System.Threading

''' <summary>
''' Progress dialog of the immediate backup. It is shown modally on the UI thread while the worker
''' reports through IProgressCallback from a thread-pool thread; each call waits until the dialog
''' has loaded and is then carried out on the UI thread. Cancel only raises IsAborting; the dialog
''' closes at EndOfWork.
''' </summary>
Public Class FormProgress
    Implements IProgressCallback

    Private initEvent As New ManualResetEvent(False)
    Private bAbort As Boolean = False
    Private bEnded As Boolean = False
    Private oParameter As Object = Nothing

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub FormProgress_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterToParent()
        initEvent.Set()
    End Sub

    Private Sub RunOnForm(ByVal method As MethodInvoker)
        initEvent.WaitOne()
        If InvokeRequired Then
            Invoke(method)
        Else
            method()
        End If
    End Sub

    Public Sub Begin(ByVal minimum As Integer, ByVal maximum As Integer) Implements IProgressCallback.Begin
        SetRange(minimum, maximum)
        RunOnForm(Sub() ProgressBar1.Value = ProgressBar1.Minimum)
    End Sub

    Public Sub Begin() Implements IProgressCallback.Begin
        RunOnForm(Sub() ProgressBar1.Value = ProgressBar1.Minimum)
    End Sub

    Public Sub SetRange(ByVal minimum As Integer, ByVal maximum As Integer) Implements IProgressCallback.SetRange
        RunOnForm(Sub()
                      ProgressBar1.Minimum = minimum
                      ProgressBar1.Maximum = Math.Max(minimum, maximum)
                  End Sub)
    End Sub

    Public Sub SetText(ByVal text As String) Implements IProgressCallback.SetText
        RunOnForm(Sub() Label1.Text = text)
    End Sub

    Public Sub StepTo(ByVal val As Integer) Implements IProgressCallback.StepTo
        RunOnForm(Sub() ProgressBar1.Value = Math.Min(Math.Max(val, ProgressBar1.Minimum), ProgressBar1.Maximum))
    End Sub

    Public Sub Increment(ByVal val As Integer) Implements IProgressCallback.Increment
        RunOnForm(Sub() ProgressBar1.Value = Math.Min(Math.Max(ProgressBar1.Value + val, ProgressBar1.Minimum), ProgressBar1.Maximum))
    End Sub

    Public ReadOnly Property IsAborting() As Boolean Implements IProgressCallback.IsAborting
        Get
            Return bAbort
        End Get
    End Property

    Public Sub EndOfWork() Implements IProgressCallback.EndOfWork
        RunOnForm(Sub()
                      bEnded = True
                      Close()
                  End Sub)
    End Sub

    Public Property Parameter() As Object Implements IProgressCallback.Parameter
        Get
            Return oParameter
        End Get
        Set(ByVal Value As Object)
            oParameter = Value
        End Set
    End Property

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        bAbort = True
        ButtonCancel.Enabled = False
        Label1.Text = "Cancelling..."
    End Sub

    ''' <summary>
    ''' The window stays open until the worker ends; closing it asks for a cancel.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        If Not bEnded Then
            e.Cancel = True
            ButtonCancel_Click(Me, EventArgs.Empty)
        End If
        MyBase.OnClosing(e)
    End Sub
End Class
