Imports System.ComponentModel
Imports IXVEVO.SupportFramework.UI.ViewModel

Namespace NorlaFen.ViewModels
    ''' <summary>
    ''' Turns the latest network check in CommonUtils.NetworkCheckObj into values for the graphical
    ''' status view. Every property has a fallback for when no check result exists yet.
    ''' </summary>
    Public Class GraphicalStatusVM
        Inherits IXVEVO.SupportFramework.UI.ViewModel.ViewModelBase

        Public ReadOnly Property SignalStrength() As Integer
            Get
                ' The "/" operator gives a fractional result, which is then rounded to the Integer
                ' using banker's rounding. For example, 100 gives 5, 70 gives 3.5 and rounds to 4,
                ' and 50 gives 2.5 and rounds to 2. With no check result the value is 0.
                Return If(Models.CommonUtils.NetworkCheckObj Is Nothing, 0, Models.CommonUtils.NetworkCheckObj.SignalStrength / 20)
            End Get
        End Property

        Public ReadOnly Property ConnectionType() As String
            Get
                ' This default is also returned when no check exists, and when a connected network
                ' type matches none of the cases below.
                Dim output = "modemconnection"

                If Models.CommonUtils.NetworkCheckObj IsNot Nothing Then
                    If Models.CommonUtils.NetworkCheckObj.IsConnected Then
                        Select Case Models.CommonUtils.NetworkCheckObj.NetworkType
                            Case Models.NetworkDiag.connectionType.Disconnected
                                output = "brokenconnection"
                            Case Models.NetworkDiag.connectionType.Wired
                                ' Equal addresses mean the local address is itself the WAN
                                ' address, so no router sits in between.
                                If Models.CommonUtils.NetworkCheckObj.IPAddress = Models.CommonUtils.NetworkCheckObj.WanIP Then
                                    'ex: my laptops are connected directly to the modem
                                    output = "directconnection"
                                Else
                                    'ex: my network consists of a modem, router (wired or wireless), and switch (optional). Several PCs can be plugged into either the router and/or switch
                                    output = "modemconnection"
                                End If
                            Case Models.NetworkDiag.connectionType.Wireless
                                If Models.CommonUtils.NetworkCheckObj.IPAddress = Models.CommonUtils.NetworkCheckObj.WanIP Then
                                    'ex: my computer is connected to a wireless access point (wireless router or ISP provided wireless modem) that is connected directly to the internet
                                    output = "directwirelessconnection"
                                Else
                                    'ex: my network consists of a ISP provided modem, router (wired or wireless), and switch (optional). Several PCs can be plugged into either the router and/or switch
                                    output = "wirelessconnection"
                                End If
                        End Select
                    Else
                        ' Not connected means a broken connection, whatever NetworkType reports.
                        output = "brokenconnection"
                    End If
                End If

                Return output
            End Get
        End Property

        Public ReadOnly Property Status() As String
            Get
                ' A missing check counts as a failure. Only IsConnected gives "testok".
                Dim output = "testfail"

                If Models.CommonUtils.NetworkCheckObj IsNot Nothing Then
                    If Models.CommonUtils.NetworkCheckObj.IsConnected Then
                        output = "testok"
                    End If
                End If

                Return output
            End Get
        End Property
    End Class
End Namespace
