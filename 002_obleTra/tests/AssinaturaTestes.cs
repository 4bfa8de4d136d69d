using System.Security.Cryptography.X509Certificates;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace obleTra.Testes
{
	public class AssinaturaTestes
	{
		const string Lote = "<EnviarLoteRpsEnvio><LoteRps Id=\"lote1\"><NumeroLote>1</NumeroLote></LoteRps></EnviarLoteRpsEnvio>";

		[Fact]
		public void Assinar_XML_com_certificado_que_nenhum_repositorio_tem_nao_assina()
		{
			string Resultado = new obleTra().Assinar_XML(Lote, "lote.xml", "CN=NINGUEM, O=Nenhuma, C=BR", "Assinadas", 0);

			Assert.DoesNotContain("<Signature", Resultado);
		}
	}
}
