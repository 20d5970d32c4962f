#!/usr/bin/env bash
# Test certificates for this project's runs and tests (stand-ins for the companies' ICP-Brasil
# certificates and the tax authority's server certificates). Idempotent.
#   - a test CA, trusted system-wide (/usr/local/share/ca-certificates + update-ca-certificates,
#     whose Mono hook copies it to Mono's trust store);
#   - one signing certificate (RSA 2048, digitalSignature) per serial number that the code names,
#     imported with its private key into Mono's current-user store "My" (the code opens "MY",
#     hence the link MY -> My);
#   - the CA key stays in that folder, where the tax-authority stand-in (stubs/sefaz) reads it to
#     issue its per-host TLS certificates.
# Keys and certificates go to $CERTIFICADOS_PASTA (~/.local/share/backend-certificados), kept for
# every checkout on this machine, so the CA that Mono trusts stays the same.
set -euo pipefail
gerados=${CERTIFICADOS_PASTA:-$HOME/.local/share/backend-certificados}
senha=teste
seriais="3E051702244BD8A6 1A1C075D322378B0 4EE02FC400E7DF5C 63A7273C2356605B 01AF53E2212E8BDA"
# One CNPJ (with valid check digits) per serial, in the same order, for the subject's CN: that of
# the filial of stubs/sqlserver/dados.sql that uses the serial.
cnpjs="18472625000111 69164085000140 11222333000181 23876078000170 96690070001755"
mkdir -p "$gerados"
cd "$gerados"

if [ ! -s ca.key ] || [ ! -s ca.crt ]; then
    rm -f ./*.key ./*.crt ./*.pfx ./*.cer ./*.srl
    openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 3650 -sha256 \
        -subj "/C=BR/O=Back end teste/CN=Back end AC de teste" \
        -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" 2>/dev/null
fi

destino=/usr/local/share/ca-certificates/backend-teste-ca.crt
if ! cmp -s ca.crt "$destino"; then
    cp ca.crt "$destino"
    # Mono's trust stores keep every root they were once given: drop an earlier test CA first.
    for f in /usr/share/.mono/certs/Trust/*.cer /usr/share/.mono/new-certs/Trust/*.0; do
        [ -e "$f" ] || continue
        if { openssl x509 -inform DER -in "$f" -noout -subject 2>/dev/null || openssl x509 -in "$f" -noout -subject 2>/dev/null; } | grep -q "Back end AC de teste"; then rm -f "$f"; fi
    done
    update-ca-certificates >/dev/null 2>&1
fi

cat > folha.ext <<'EXT'
basicConstraints=critical,CA:FALSE
keyUsage=critical,digitalSignature,nonRepudiation,keyEncipherment
extendedKeyUsage=clientAuth,emailProtection
subjectKeyIdentifier=hash
authorityKeyIdentifier=keyid
EXT

# Mono drops the private key (HasPrivateKey False) of an RSA key whose D is shorter than the
# modulus or whose P, Q, DP, DQ or InverseQ is shorter than half of it: this is true when every
# value of the key has its full length (bytes of the value, without a leading zero byte).
chave_completa() {
    [ "$(openssl rsa -in "$1" -traditional -outform DER 2>/dev/null | openssl asn1parse -inform DER |
        awk -F: '/INTEGER/{printf "%d ", length($NF)/2}')" = "1 256 3 256 128 128 128 128 128 " ]
}

set -- $cnpjs
for serial in $seriais; do
    cnpj=$1; shift
    # Made again when missing, made for another CNPJ or with a key that Mono can't use.
    if [ ! -s "$serial.pfx" ] || ! openssl x509 -in "$serial.crt" -noout -subject 2>/dev/null | grep -q ":$cnpj$" ||
        ! chave_completa "$serial.key"; then
        while :; do
            openssl req -newkey rsa:2048 -nodes -keyout "$serial.key" -out "$serial.csr" \
                -subj "/C=BR/O=ICP-Brasil/OU=Teste/CN=EMPRESA TESTE $serial:$cnpj" 2>/dev/null
            if chave_completa "$serial.key"; then break; fi
        done
        openssl x509 -req -in "$serial.csr" -CA ca.crt -CAkey ca.key -set_serial "0x$serial" \
            -days 1825 -sha256 -extfile folha.ext -out "$serial.crt" 2>/dev/null
        openssl x509 -in "$serial.crt" -outform DER -out "$serial.cer"
        openssl pkcs12 -export -in "$serial.crt" -inkey "$serial.key" -out "$serial.pfx" -passout "pass:$senha" \
            -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -name "$serial"
        rm -f "$serial.csr"
    fi
done

# Mono's current-user stores; "MY" (the name the code opens) is the same folder as "My".
loja="$HOME/.config/.mono/certs"
mkdir -p "$loja/My"
if [ ! -e "$loja/MY" ]; then ln -s My "$loja/MY"; fi
# A certificate of an earlier CA with one of these serials would be found first: drop it.
for f in "$loja"/My/*.cer; do
    [ -e "$f" ] || continue
    serial=$(openssl x509 -inform DER -in "$f" -noout -serial 2>/dev/null | sed 's/serial=//')
    if [[ " $seriais " == *" $serial "* ]] && ! cmp -s "$f" "$serial.cer"; then rm -f "$f"; fi
done
for serial in $seriais; do
    presente=0
    for f in "$loja"/My/*.cer; do
        if cmp -s "$f" "$serial.cer"; then presente=1; fi
    done
    if [ "$presente" = 0 ]; then
        certmgr -add -c My "$serial.cer" >/dev/null
        certmgr -importKey -c -p "$senha" My "$serial.pfx" >/dev/null
    fi
done
