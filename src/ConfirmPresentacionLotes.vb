' Confirmation dialog for a batch submission. It shows the presenter's NIF next to a name read
' from a matching personal certificate, shows the preproduction label when that flag is set, and
' returns OK or Cancel to its caller. Both write-only properties must be set before the form
' loads, because the Load handler reads them. A NIF with no valid certificate ends the whole
' process instead of returning a result.
Imports System.Security.Cryptography.X509Certificates

Public Class ConfirmPresentacionLotes

    Private msPresentadorNIF As String
    Private mbPre As Boolean

    Public WriteOnly Property PresentadorNIF() As String
        Set(ByVal value As String)
            msPresentadorNIF = value
        End Set
    End Property
    Public WriteOnly Property Preproduccion() As Boolean
        Set(ByVal value As Boolean)
            mbPre = value
        End Set
    End Property

    Private Sub chkConforme_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConforme.CheckedChanged
        ' The send button follows the checkbox, so OK can only be chosen while the box is ticked.
        btnFirmaEnvio.Enabled = chkConforme.Checked
    End Sub
    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        ' Setting DialogResult on a form shown with ShowDialog closes it and hands this value back
        ' to the caller.
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub btnFirmaEnvio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirmaEnvio.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Function ObtenerNombreCertificado() As String

        Dim myStore As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)

        myStore.Open(OpenFlags.ReadOnly)
        Dim myCert As New X509Certificate2

        ' Searches the current user's personal store for subjects containing the NIF, and the
        ' final True keeps only certificates that pass validation. When several match, the first
        ' one is used.
        Dim myFoundCerts As X509Certificate2Collection = _
            myStore.Certificates.Find(X509FindType.FindBySubjectName, msPresentadorNIF, True)

        If myFoundCerts.Count = 0 Then
            EscribirLog("ERROR: No se ha encontrado ningún certificado válido para CIF " & msPresentadorNIF)
            ' Exit code -2 marks a missing certificate, and it ends the process from inside the
            ' Load handler.
            System.Environment.Exit(-2)
        End If
        EscribirLog("Certificado encontrado: " & myFoundCerts(0).Subject)

        myCert = myFoundCerts.Item(0)

        ' Takes the subject's O= value up to the next comma or the end. "CN=A, O=X Y, C=ES" gives
        ' "X Y". A subject without O= gives its CN.
        If myCert.Subject.IndexOf("O=") = -1 Then Return myCert.GetNameInfo(X509NameType.SimpleName, False)
        Dim iInicio As Integer = myCert.Subject.IndexOf("O=") + 2
        Dim ifin As Integer = myCert.Subject.IndexOf(",", iInicio)
        If ifin = -1 Then ifin = myCert.Subject.Length
        Return myCert.Subject.Substring(iInicio, ifin - iInicio)

    End Function

    Private Sub ConfirmPresentacionLotes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblPresentador.Text = msPresentadorNIF & " - " & ObtenerNombreCertificado()
        lblPreproduccion.Visible = mbPre
    End Sub
End Class
