' Drives the discrete outputs of a networked IO controller whose connection is set up by the
' IOControl base from an IP address and port. Every public method follows the same path: it builds
' one OutputChange aimed at a fixed output number and passes its XML serialization to SendPacket
' with the tag "MSG" and the value 1. The class holds no state of its own, so calls are
' independent and can come in any order.
Imports RenleTro.MicroIO
Imports RenleTro.MicroIO.SerialControl
Imports RenleTro.MicroIO.OutputChange

Public Class G400_IO : Inherits IOControl

    'Outputs
    ' 0: Stack Light Green, On/Off
    ' 1: Stack Light Amber, Solid, Flash
    ' 2: Stack Light Red, On/Off
    ' 3: Audibile Buzzer, On/Off
    ' 4: Status Light, On/Off
    ' 5: Lightbar Enable, On/Off
    ' 6: Pass/Fail Output, On/Off
    ' 7: Tamp Output, On/Off

    Public Sub New(ByVal IPAddress As String, ByVal Port As Integer)
        ' The address and port go straight to IOControl, so delivery of every packet below depends
        ' only on the base class.
        MyBase.New(IPAddress, Port)
    End Sub

    Public Sub SetAudibleState(ByVal state As Boolean)
        Dim AudibleChange As New OutputChange(3, state)
        Me.SendPacket("MSG", 1, AudibleChange.XmlSerialize)
    End Sub

    Public Sub SetSystemReadyState(ByVal State As Boolean)
        Dim ReadyState As New OutputChange(4, State)
        Me.SendPacket("MSG", 1, ReadyState.XmlSerialize)
    End Sub

    Public Sub SetPAPActive(ByVal IsActive As Boolean)
        Dim LightBarEnable As New OutputChange(5, IsActive)
        Me.SendPacket("MSG", 1, LightBarEnable.XmlSerialize)
    End Sub

    ''' <summary>
    ''' This turns output 2 on, the same output SetSLRed drives, so it lights the red stack light;
    ''' within this class only SetSLRed(False) turns it off again.
    ''' </summary>
    Public Sub PalletFailed()
        Dim PalletFailedChange As New OutputChange(2, True)
        Me.SendPacket("MSG", 1, PalletFailedChange.XmlSerialize)
    End Sub

    Public Sub ToggleProductDetect()
        ' This targets output 4, the output SetSystemReadyState switches, so this blink and the
        ' ready state act on the same status light.
        Dim ProductDetectToggle As New OutputChange(4, LEDStates.BlinkOnce, 750, 0, 0)
        Me.SendPacket("MSG", 1, ProductDetectToggle.XmlSerialize)
    End Sub

    Public Sub Process_PassFail(ByVal Passed As Boolean)
        Dim PassFailChange As New OutputChange(6, Passed)
        Me.SendPacket("MSG", 1, PassFailChange.XmlSerialize)
    End Sub

    Public Sub Tamp(ByVal IsTamping As Boolean)
        Dim TampChange As New OutputChange(7, IsTamping)
        Me.SendPacket("MSG", 1, TampChange.XmlSerialize)
    End Sub

    Public Sub SetSLGreen(ByVal State As Boolean)
        Dim SLGrChange As New OutputChange(0, State)
        Me.SendPacket("MSG", 1, SLGrChange.XmlSerialize)
    End Sub

    Public Sub SetSLAmberFlash()
        ' Unlike SetSLAmber, this passes an LED state and three timing values instead of a
        ' Boolean; SetSLAmber on output 1 replaces it.
        Dim SLAmberFlash As New OutputChange(1, LEDStates.BlinkContinuous, 1000, 1000, 999999999)
        Me.SendPacket("MSG", 1, SLAmberFlash.XmlSerialize)
    End Sub

    Public Sub SetSLAmber(ByVal State As Boolean)
        Dim SLAmberChange As New OutputChange(1, State)
        Me.SendPacket("MSG", 1, SLAmberChange.XmlSerialize)
    End Sub

    Public Sub SetSLRed(ByVal State As Boolean)
        Dim SLRedChange As New OutputChange(2, State)
        Me.SendPacket("MSG", 1, SLRedChange.XmlSerialize)
    End Sub

End Class
