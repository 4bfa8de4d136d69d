#!/usr/bin/env bash
# Stand-in for the host machine's own set-up, for Mono: the company's A1 certificate in the
# current user's "MY" store, and the Internet Settings key of the current user's registry.
# It makes a self-signed test company certificate once (RSA, CNPJ in its CN, key usage
# digitalSignature, with its private key), puts it and its key into Mono's user store, links
# the store name MY to Mono's My folder, and writes ProxyEnable 0 into Mono's user registry;
# with --proxy host:port it writes ProxyEnable 1 and ProxyServer host:port instead.
# It prints the certificate's subject: the text that Set_Nome_Certificado and 002 take.
# Usage: bash stubs/setup-host.sh [--proxy host:port]
set -euo pipefail
CN="EMPRESA TESTE LTDA:12345678000199"
O="Empresa Teste"
C="BR"
PASS="teste"
dir="$HOME/.config/obleTra-host"
certs="$HOME/.config/.mono/certs"
mkdir -p "$dir" "$certs"
if [ ! -f "$dir/empresa.pfx" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -keyout "$dir/key.pem" -out "$dir/cert.pem" -days 3650 \
    -subj "/C=$C/O=$O/CN=$CN" -addext "keyUsage=critical,digitalSignature" 2>/dev/null
  openssl pkcs12 -export -in "$dir/cert.pem" -inkey "$dir/key.pem" -out "$dir/empresa.pfx" -passout "pass:$PASS" \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi
certmgr -add -c -p "$PASS" My "$dir/empresa.pfx" >/dev/null
certmgr -importKey -c -p "$PASS" My "$dir/empresa.pfx" >/dev/null
[ -e "$certs/MY" ] || ln -s My "$certs/MY"
reg="$HOME/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/internet settings"
mkdir -p "$reg"
if [ "${1:-}" = "--proxy" ]; then
  printf '<values><value name="ProxyEnable" type="int">1</value><value name="ProxyServer" type="string">%s</value></values>\n' "$2" > "$reg/values.xml"
else
  printf '<values><value name="ProxyEnable" type="int">0</value></values>\n' > "$reg/values.xml"
fi
echo "CN=$CN, O=$O, C=$C"
