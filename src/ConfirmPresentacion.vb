' Confirmation dialog shown before a filing is signed and sent. The caller sets the write-only
' properties before the form loads, because Load reads them to fill the labels. To name the
' presenter, Load looks up a certificate in the current user's personal store by the presenter
' NIF. Ticking the agreement box enables the sign-and-send button, and each button closes the
' dialog with OK or Cancel.
Imports System.Security.Cryptography.X509Certificates

Public Class ConfirmPresentacion
    Private msModelo As String
    Private msPresentadorNIF As String
    Private msDeclaranteNIF As String
    Private msDeclaranteNombre As String
    ''' <summary>
    ''' Only controls whether the pre-production label is visible.
    ''' </summary>
    Private mbPre As Boolean

    Public WriteOnly Property Modelo As String
        Set(value As String)
            msModelo = value
        End Set
    End Property

    Public WriteOnly Property PresentadorNIF As String
        Set(value As String)
            msPresentadorNIF = value
        End Set
    End Property

    Public WriteOnly Property DeclaranteNIF As String
        Set(value As String)
            msDeclaranteNIF = value
        End Set
    End Property

    Public WriteOnly Property DeclaranteNombre As String
        Set(value As String)
            msDeclaranteNombre = value
        End Set
    End Property

    Public WriteOnly Property Preproduccion As Boolean
        Set(value As Boolean)
            mbPre = value
        End Set
    End Property

    Private Sub chkConforme_CheckedChanged(sender As Object, e As EventArgs) Handles chkConforme.CheckedChanged
        ' OK can be returned only while the agreement box is ticked, since unticking disables the
        ' button again.
        btnFirmaEnvio.Enabled = chkConforme.Checked
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        ' Setting DialogResult closes a modally shown form and hands this value back to the caller
        ' of ShowDialog.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnFirmaEnvio_Click(sender As Object, e As EventArgs) Handles btnFirmaEnvio.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Function ObtenerNombreCertificado() As String
        Dim Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Dim certDigital As New X509Certificate2
        Dim Col As X509Certificate2Collection
        Dim Inicio As Integer
        Dim Final As Integer

        Store.Open(OpenFlags.ReadOnly)
        ' FindBySubjectName matches any subject containing the NIF text, and True keeps only
        ' certificates that validate.
        Col = Store.Certificates.Find(X509FindType.FindBySubjectName, msPresentadorNIF, True)
        If Col.Count = 0 Then
            Funciones.EscribirLog("ERROR: No se ha encontrado ningún certificado válido para CIF " & msPresentadorNIF)
            ' Ends the whole process with exit code -2, so the dialog never appears.
            Environment.Exit(-2)
        End If
        Funciones.EscribirLog("Certificado encontrado: " & Col(0).Subject)
        ' When several certificates match, the first one found is used.
        certDigital = Col(0)
        ' The shown name is the subject's O= value up to the next comma or the end: "CN=x,
        ' O=Empresa, C=ES" gives "Empresa". A subject without O= shows its CN.
        If certDigital.Subject.IndexOf("O=") = -1 Then Return certDigital.GetNameInfo(X509NameType.SimpleName, False)
        Inicio = certDigital.Subject.IndexOf("O=") + 2
        Final = certDigital.Subject.IndexOf(",", Inicio)
        ' With no comma after O=, the organisation is the last attribute and runs to the end.
        If Final = -1 Then Final = certDigital.Subject.Length
        Return certDigital.Subject.Substring(Inicio, Final - Inicio)
    End Function

    Private Sub ConfirmPresentacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblTituloModelo.Text = lblTituloModelo.Text.Replace("XXX", msModelo)
        ' The certificate lookup happens here during Load, so a failed lookup stops the program
        ' before the form shows.
        lblPresentador.Text = msPresentadorNIF & " - " & Me.ObtenerNombreCertificado
        lblDeclarante.Text = "en Nombre de " & msDeclaranteNIF & " - " & msDeclaranteNombre
        lblPreproduccion.Visible = mbPre
    End Sub
End Class
