/*
 * Tests for the obleTra signing component that sign small NFS-e style XML samples and check the
 * result with SignedXml. The helpers Seletor and Vencido drive the certificate picker and place an
 * expired certificate in the user's store. Every call that signs expects a certificate with
 * subject Seletor.Certificado to be installed.
 */
using System;
using System.Security.Cryptography.Xml;
using System.Xml;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace obleTra.Testes
{
	public class AssinaturaTestes
	{
		const string Lote = "<EnviarLoteRpsEnvio><LoteRps Id=\"lote1\"><NumeroLote>1</NumeroLote></LoteRps></EnviarLoteRpsEnvio>";
		const string Cancelamento = "<CancelarNfseEnvio><Pedido><InfPedidoCancelamento Id=\"canc1\"><Numero>7</Numero></InfPedidoCancelamento></Pedido></CancelarNfseEnvio>";

		/// <summary>
		/// CheckSignature with no arguments uses the key found in the signature's own KeyInfo, so
		/// this confirms integrity, not trust in the certificate.
		/// </summary>
		static bool Valida(XmlDocument documento, XmlElement assinatura)
		{
			SignedXml verificador = new SignedXml(documento);
			verificador.LoadXml(assinatura);
			return verificador.CheckSignature();
		}

		[Fact]
		public void Assinar_com_certificado_que_nenhum_repositorio_tem_devolve_vazio()
		{
			// Both signing entry points return an empty string when no store holds the subject.
			Assert.Equal("", new obleTra().Assinar_XML(Lote, "lote.xml", "CN=NINGUEM, O=Nenhuma, C=BR", "Assinadas", 0));
			Assert.Equal("", new obleTra().Assinar_Elementos_XML(Lote, "lote.xml", "CN=NINGUEM, O=Nenhuma, C=BR", "Assinadas", "EnviarLoteRpsEnvio", "LoteRps", "Id", 0));
		}

		[Fact]
		public void Busca_X509_acha_pelo_assunto_ou_pelo_seletor_e_devolve_vazio_ao_cancelar()
		{
			obleTra Funcoes = new obleTra();

			Assert.Equal(Seletor.Certificado, Funcoes.Busca_X509(Seletor.Certificado).Subject);
			// A subject of " " opens the picker, and Seletor clicks OK on the matching entry.
			using (new Seletor(Seletor.Certificado))
				Assert.Equal(Seletor.Certificado, Funcoes.Busca_X509(" ").Subject);
			// Cancelling the picker yields a certificate whose Handle is IntPtr.Zero rather than
			// null.
			using (new Seletor(null))
				Assert.Equal(IntPtr.Zero, Funcoes.Busca_X509(" ").Handle);
			// An expired certificate is not returned even when its subject matches exactly.
			using (new Vencido())
				Assert.Equal(IntPtr.Zero, Funcoes.Busca_X509(Vencido.Assunto).Handle);
		}

		[Fact]
		public void Busca_Nome_X509_devolve_o_assunto_escolhido_ou_vazio_ao_cancelar()
		{
			obleTra Funcoes = new obleTra();

			using (new Seletor(Seletor.Certificado))
				Assert.Equal(Seletor.Certificado, Funcoes.Busca_Nome_X509());
			using (new Seletor(null))
				Assert.Equal("", Funcoes.Busca_Nome_X509());
			// Choosing the expired certificate in the picker still gives an empty name.
			using (new Vencido())
			using (new Seletor(Vencido.Assunto))
				Assert.Equal("", Funcoes.Busca_Nome_X509());
		}

		/// <summary>
		/// Reference 0 signs LoteRps and 1 signs InfPedidoCancelamento; the URI is '#' plus that
		/// element's Id.
		/// </summary>
		[Theory]
		[InlineData(Lote, 0, "#lote1")]
		[InlineData(Cancelamento, 1, "#canc1")]
		public void Assinar_XML_assina_o_elemento_do_lote_ou_do_pedido(string Xml, int Referencia, string Uri)
		{
			XmlDocument Documento = new XmlDocument();
			Documento.LoadXml(new obleTra().Assinar_XML(Xml, "lote.xml", Seletor.Certificado, "Assinadas", Referencia));

			XmlElement Assinatura = (XmlElement)Documento.DocumentElement.LastChild;
			Assert.Equal("Signature", Assinatura.LocalName);
			Assert.Equal(Uri, Assinatura.GetElementsByTagName("Reference", SignedXml.XmlDsigNamespaceUrl)[0].Attributes["URI"].Value);
			Assert.True(Valida(Documento, Assinatura));
		}

		[Fact]
		public void Assinar_Elementos_XML_assina_cada_elemento_pai_sobre_seu_ultimo_elemento()
		{
			// The first Rps has a1 and a2, so its signature must reference #a2. The second has
			// only b1.
			string Xml = "<Lote><Rps><InfRps Id=\"a1\">1</InfRps><InfRps Id=\"a2\">2</InfRps></Rps><Rps><InfRps Id=\"b1\">3</InfRps></Rps></Lote>";

			XmlDocument Documento = new XmlDocument();
			Documento.LoadXml(new obleTra().Assinar_Elementos_XML(Xml, "lote.xml", Seletor.Certificado, "Assinadas", "Rps", "InfRps", "Id", 0));

			XmlNodeList Pais = Documento.GetElementsByTagName("Rps");
			Assert.Equal(2, Pais.Count);
			string[] Uris = { "#a2", "#b1" };
			for (int i = 0; i < Pais.Count; i++)
			{
				// The search covers descendants, so a count of one shows each parent got exactly
				// one signature.
				XmlNodeList Assinaturas = ((XmlElement)Pais[i]).GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
				Assert.Equal(1, Assinaturas.Count);
				Assert.Equal(Uris[i], ((XmlElement)Assinaturas[0]).GetElementsByTagName("Reference", SignedXml.XmlDsigNamespaceUrl)[0].Attributes["URI"].Value);
				Assert.True(Valida(Documento, (XmlElement)Assinaturas[0]));
			}
		}
	}
}
