Imports System
Imports System.Device.Location

Module GeoLocalizacao

    Public Sub ResolveAddressSync()
        Dim Watcher As GeoCoordinateWatcher = New GeoCoordinateWatcher(GeoPositionAccuracy.High)

        Dim Started As Boolean = False
        Watcher.MovementThreshold = 1.0
        Started = Watcher.TryStart(False, TimeSpan.FromMilliseconds(1000))

        Dim Resolver As CivicAddressResolver = New CivicAddressResolver()

        If (Started) Then
            If (Not Watcher.Position.Location.IsUnknown) Then
                Dim Found As CivicAddress = Resolver.ResolveAddress(Watcher.Position.Location)
                If (Not Found.IsUnknown) Then
                    ' use postal code
                    LordaVex.FuncoesWeb.GravaLinha("c:\Localizacao.txt", "Região: " + Found.CountryRegion + " Código Postal: " + Found.PostalCode)

                Else
                    ' failed to resolve this location
                    LordaVex.FuncoesWeb.GravaLinha("c:\Localizacao.txt", "Localização desconhecida.")
                End If
            End If

        Else
            ' cannot get a location with current settings
            LordaVex.FuncoesWeb.GravaLinha("c:\Localizacao.txt", "Coordenadas desconhecidas.")
        End If
    End Sub

    Public Sub ResolveCivicAddressAsync()
        Dim watcher As GeoCoordinateWatcher = New GeoCoordinateWatcher(GeoPositionAccuracy.High)

        Dim started As Boolean = False
        watcher.MovementThreshold = 1.0
        started = watcher.TryStart(False, TimeSpan.FromMilliseconds(1000))

        If (started) Then
            Dim resolver As CivicAddressResolver = New CivicAddressResolver()
            AddHandler resolver.ResolveAddressCompleted, AddressOf resolver_ResolveAddressCompleted

            If (Not watcher.Position.Location.IsUnknown) Then
                resolver.ResolveAddressAsync(watcher.Position.Location)
            End If
        End If

        watcher.Start()
    End Sub

    Public Sub resolver_ResolveAddressCompleted(ByVal sender As Object, ByVal e As ResolveAddressCompletedEventArgs)
        If (Not e.Address.IsUnknown) Then
            ' use postal code
            LordaVex.FuncoesWeb.GravaLinha("c:\Localizacao.txt", "Região: " + e.Address.CountryRegion + " Código Postal: " + e.Address.PostalCode)
        Else
            LordaVex.FuncoesWeb.GravaLinha("c:\Localizacao.txt", "Localização desconhecida.")
        End If
    End Sub

End Module
