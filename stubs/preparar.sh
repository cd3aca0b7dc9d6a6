#!/bin/sh
# Prepares this machine, idempotently and as root, for AEATCom's runs and tests against the
# STAND-IN tax agency (aeat.py): the Debian packages, a test CA and the agency hosts' server
# certificate (trusted here), the agency host names on 127.0.0.1, the test certificates in Mono's
# CurrentUser My store, the build with AEATCOMJ.jar beside AEATCom.exe, Xvfb on :99 and the
# stand-in on 127.0.0.1:443. What it makes lives in $AEAT_ESTADO (/var/lib/aeat-standin).
set -e
AQUI=$(cd "$(dirname "$0")" && pwd)
RAIZ=$(dirname "$AQUI")
ESTADO=${AEAT_ESTADO:-/var/lib/aeat-standin}
HOSTS="www6.aeat.es www7.aeat.es www1.agenciatributaria.gob.es www2.agenciatributaria.gob.es www4.agenciatributaria.gob.es www5.agenciatributaria.gob.es www6.agenciatributaria.gob.es www9.agenciatributaria.gob.es"
CLAVE=aeatcom

faltan=""
for p in mono-complete xvfb xdotool openssl python3 default-jdk-headless ca-certificates; do
    dpkg -s "$p" >/dev/null 2>&1 || faltan="$faltan $p"
done
if [ -n "$faltan" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $faltan
fi

mkdir -p "$ESTADO"
cd "$ESTADO"
if [ ! -f ca.crt ]; then
    openssl genpkey -quiet -algorithm RSA -out ca.key
    openssl req -x509 -new -key ca.key -days 3650 -out ca.crt -subj "/C=ES/O=AEATCom pruebas/CN=AEATCom CA de pruebas $(date +%Y%m%d%H%M%S)"
    rm -f servidor.crt presentador.pfx persona.pfx
fi
if [ ! -f servidor.crt ]; then
    san=$(for h in $HOSTS; do printf 'DNS:%s,' "$h"; done)
    openssl genpkey -quiet -algorithm RSA -out servidor.key
    openssl req -new -key servidor.key -out servidor.csr -subj "/C=ES/O=AEATCom pruebas/CN=www1.agenciatributaria.gob.es"
    printf 'subjectAltName=%s\n' "${san%,}" > servidor.ext
    openssl x509 -req -in servidor.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -out servidor.crt -extfile servidor.ext
fi
# Mono keeps an RSA key's private numbers at fixed widths (d as wide as the modulus, the others half
# as wide) and hands them to its TLS (btls) as DER: a shorter number gets a leading zero byte that btls
# refuses, and the certificate is left with no usable private key (SecureChannelFailure). About one
# key in sixteen is like that, so a client key is made again until its numbers are full width.
clave_completa() {
    openssl rsa -in "$1" -traditional -outform DER 2>/dev/null | openssl asn1parse -inform DER 2>/dev/null |
        awk '/INTEGER/ { n++; b = length($NF) / 2; if (n == 2) w = b
                         if ((n == 4 && b < w) || (n > 4 && b < w / 2)) corta = 1 }
             END { exit !(n == 9 && !corta) }'
}
# The presenter (a company, O= its name) and a taxpayer of contribuyentes.json (a person, no O=).
for c in "presentador B12345674 ASESORIA PRUEBAS SL" "persona 12345678Z GARCIA LOPEZ JUAN"; do
    set -- $c
    fichero=$1 nif=$2
    shift 2
    if [ ! -f "$fichero.pfx" ] || ! clave_completa "$fichero.key"; then
        rm -f "$fichero.key"
        while ! clave_completa "$fichero.key"; do openssl genpkey -quiet -algorithm RSA -out "$fichero.key"; done
        openssl req -new -key "$fichero.key" -out "$fichero.csr" -subj "/C=ES$([ "$fichero" = persona ] || echo "/O=$*")/CN=$nif $*"
        printf 'extendedKeyUsage=clientAuth\n' > cliente.ext
        openssl x509 -req -in "$fichero.csr" -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -out "$fichero.crt" -extfile cliente.ext
        openssl x509 -in "$fichero.crt" -noout -serial | cut -d= -f2 > "$fichero.serial"
        openssl pkcs12 -export -in "$fichero.crt" -inkey "$fichero.key" -out "$fichero.pfx" -passout pass:$CLAVE \
            -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
    fi
    # One certificate per NIF in the store: this one, in place of any earlier.
    certmgr -list -c My | awk -v n="$nif" '/Subject Name:/ { s = index($0, n) } /Unique Hash:/ && s { print $3 }' |
        while read -r huella; do certmgr -del -c My "$huella" >/dev/null; done
    certmgr -add -c -p $CLAVE My "$fichero.pfx" >/dev/null
    certmgr -importKey -c -p $CLAVE My "$fichero.pfx" >/dev/null
done
ancla=/usr/local/share/ca-certificates/aeat-standin-$(openssl x509 -in ca.crt -noout -serial | cut -d= -f2).crt
if [ ! -f "$ancla" ]; then
    rm -f /usr/local/share/ca-certificates/aeat-standin*.crt
    cp ca.crt "$ancla"
    update-ca-certificates >/dev/null
    cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
fi
grep -q "www9.agenciatributaria.gob.es" /etc/hosts || echo "127.0.0.1 $HOSTS" >> /etc/hosts

# The build, and AEATCOMJ.jar beside AEATCom.exe: a jar that the shell runs as a file.
dotnet build "$RAIZ/src" -nologo -v q
mkdir -p "$ESTADO/jar"
javac -d "$ESTADO/jar" "$AQUI/AEATCOMJ.java"
jar cfe "$ESTADO/AEATCOMJ.zip" AEATCOMJ -C "$ESTADO/jar" .
salida="$RAIZ/src/bin/Debug/net48/AEATCOMJ.jar"
printf '#!/bin/sh\nexec java -jar "$0" "$@"\n' | cat - "$ESTADO/AEATCOMJ.zip" > "$salida"
chmod +x "$salida"

# -noreset: else Xvfb resets when its last client leaves (an xdotool poll), and a program that
# connects meanwhile gets "Could not open display".
pgrep -f "Xvfb :99" >/dev/null || { nohup Xvfb :99 -noreset -screen 0 1024x768x24 >"$ESTADO/xvfb.log" 2>&1 & }
pkill -f "aeat[.]py" && sleep 1
nohup python3 "$AQUI/aeat.py" "$ESTADO" >"$ESTADO/servidor.log" 2>&1 &
for i in 1 2 3 4 5 6 7 8 9 10; do
    python3 -c "import socket; socket.create_connection(('127.0.0.1', 443), 1)" 2>/dev/null && exit 0
    sleep 1
done
echo "El servidor sustituto no arranca: $ESTADO/servidor.log" >&2
exit 1
