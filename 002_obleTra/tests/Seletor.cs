using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;

namespace obleTra.Testes
{
	/// <summary>
	/// Answers the certificate picker from a WinForms timer on the test's thread: chooses the
	/// certificate whose subject is given, or cancels when it is null.
	/// </summary>
	sealed class Seletor : IDisposable
	{
		public const string Certificado = "CN=EMPRESA TESTE LTDA:12345678000199, O=Empresa Teste, C=BR";
		readonly Timer relogio = new Timer { Interval = 100 };

		public Seletor(string escolha)
		{
			relogio.Tick += (s, e) =>
			{
				foreach (Form janela in Application.OpenForms.Cast<Form>().ToList())
				{
					if (!janela.Visible || janela.Text != "Certificado(s) Digital(is) disponível(is)") continue;
					ListBox lista = (ListBox)janela.Controls["lst_Certificados"];
					lista.SelectedIndex = lista.Items.IndexOf(escolha ?? "");
					((Button)janela.Controls[escolha == null ? "cmd_Cancelar" : "cmd_OK"]).PerformClick();
				}
			};
			relogio.Start();
		}

		public void Dispose()
		{
			relogio.Dispose();
		}
	}

	/// <summary>
	/// Keeps an expired certificate (2020 to 2021, key usage digitalSignature, no private key) in
	/// the current user's MY store while it lives.
	/// </summary>
	sealed class Vencido : IDisposable
	{
		public const string Assunto = "CN=EMPRESA VENCIDA, O=Empresa Teste, C=BR";
		readonly X509Certificate2 certificado = new X509Certificate2(Convert.FromBase64String(
			"MIICBjCCAW+gAwIBAgIBATANBgkqhkiG9w0BAQsFADA/MQswCQYDVQQGEwJCUjEWMBQGA1UECgwNRW1wcmVzYSBUZXN0ZTEYMBYGA1UEAwwPRU1QUkVTQSBWRU5DSURBMB4XDTIwMDEwMTAwMDAwMFoXDTIxMDEwMTAwMDAwMFowPzELMAkGA1UEBhMCQlIxFjAUBgNVBAoMDUVtcHJlc2EgVGVzdGUxGDAWBgNVBAMMD0VNUFJFU0EgVkVOQ0lEQTCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEA4YQ6gMWcDLRKlMdH94yIropiwJ9qPLCkDf984rgfXzljOewF/Jmmhc82gaYKJSBj8ljouAtICxetj4lw1YUNGK9zl5D6DVj2y5uPM3zk1iwiuKX88FEBE8l8kYSsRWKmpOuKD0IbJVSv4apdz2aZwTzLScwKdDT2ZXxs8axBUQUCAwEAAaMSMBAwDgYDVR0PAQH/BAQDAgeAMA0GCSqGSIb3DQEBCwUAA4GBALOZ/DPddx0x8zE9ipeWhBHt31kj26H/lvSs7vXLv8TzVryHn4/T6oZKWfvCwITHpIuib8Jnzm94YVjebnfRG6gDRDUOjiay8XguKDdi59nu2asZZmCZMEVN0pXapzLDxuEp7i3B1VB7lQMkBSxUGeKC2giQkqvbggCsof2Jjpp5"));

		public Vencido()
		{
			using (X509Store store = Abrir()) store.Add(certificado);
		}

		public void Dispose()
		{
			using (X509Store store = Abrir()) store.Remove(certificado);
		}

		static X509Store Abrir()
		{
			X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
			store.Open(OpenFlags.ReadWrite);
			return store;
		}
	}
}
