#!/usr/bin/env bash
# Prepares this machine for the service and starts, unless already running, the stand-ins of the
# servers it talks to: the cloud API (CloudApi), the printer (snmpd with snmpd.conf) and the mail
# server (MailServer). Idempotent; run as root. Keys, certificates, pid files, logs and what the
# stand-ins receive stay in stubs/run, which git ignores.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p run

paquetes="mono-devel mono-4.0-service ca-certificates-mono snmpd snmp xvfb"
if ! dpkg -s $paquetes >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $paquetes >/dev/null
fi

# The CA is named anew each time: Mono's store names a certificate by its subject.
if [ ! -f run/server.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=ServicioWindows stand-in CA $(date +%s)" \
    -keyout run/ca.key -out run/ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=api.servidor.example" \
    -keyout run/server.key -out run/server.csr 2>/dev/null
  printf 'subjectAltName=DNS:api.servidor.example,DNS:smtp.correo.example\n' > run/san.ext
  openssl x509 -req -days 3650 -in run/server.csr -CA run/ca.crt -CAkey run/ca.key -CAcreateserial \
    -extfile run/san.ext -out run/server.crt 2>/dev/null
  openssl pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -passout pass: \
    -in run/server.crt -inkey run/server.key -out run/server.pfx
fi
if ! cmp -s run/ca.crt /usr/local/share/ca-certificates/serviciowindows-stand-in.crt; then
  cp run/ca.crt /usr/local/share/ca-certificates/serviciowindows-stand-in.crt
  update-ca-certificates >/dev/null 2>&1
fi
listener=~/.config/.mono/httplistener
mkdir -p $listener
openssl x509 -in run/server.crt -outform DER -out $listener/443.cer
openssl rsa -in run/server.key -outform PVK -pvk-none -out $listener/443.pvk 2>/dev/null
grep -q "api.servidor.example" /etc/hosts || echo "127.0.0.1 api.servidor.example smtp.correo.example" >> /etc/hosts

arrancar() { # name, command...
  local nombre=$1; shift
  if [ -f run/$nombre.pid ] && kill -0 "$(cat run/$nombre.pid)" 2>/dev/null; then return; fi
  nohup "$@" > run/$nombre.log 2>&1 &
  echo $! > run/$nombre.pid
}
for proyecto in CloudApi MailServer InstallUtil; do
  dotnet build -v q -nologo $proyecto > run/build-$proyecto.log || { cat run/build-$proyecto.log; exit 1; }
done
arrancar cloudapi mono CloudApi/bin/Debug/net48/CloudApi.exe
arrancar correo mono MailServer/bin/Debug/net48/MailServer.exe
arrancar snmpd snmpd -f -Lf run/snmpd-agent.log -C -c "$PWD/snmpd.conf"

for intento in $(seq 60); do
  if grep -qs listening run/cloudapi.log && grep -qs listening run/correo.log \
    && snmpget -v2c -c public -t 1 -r 0 127.0.0.1 1.3.6.1.2.1.1.1.0 >/dev/null 2>&1; then
    echo "Stand-ins ready: cloud API on 443, mail on 587, printer on udp 161"
    exit 0
  fi
  sleep 1
done
echo "Stand-ins did not start; see stubs/run/*.log" >&2
exit 1
