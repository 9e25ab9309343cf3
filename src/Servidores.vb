''' <summary>
''' Holds the API base address and login, and builds the readings, parks and token URLs from that
''' base once, when the module initializes.
''' </summary>
Module Servidores

    Public servidor As String = "https://api.servidor.example"
    Public user As String = "API_USER"
    Public pass As String = "API_PASSWORD"

    Public servidor_lecturas As String = servidor & "/api/v1/fotocopiadoras/lecturas"
    Public servidor_parque As String = servidor & "/api/v1/fotocopiadoras/parquesapp/"
    Public servidor_token As String = servidor & "/api/v1/token"

End Module
