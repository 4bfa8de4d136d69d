using System;
using System.Linq;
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
}
