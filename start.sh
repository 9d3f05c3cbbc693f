#!/usr/bin/env bash
# Starts the site on http://127.0.0.1:$PORT (8080): builds it if needed, starts the stand-ins
# (stubs/), then fastcgi-mono-server4 behind nginx. `./start.sh DATA.sql` loads that data file
# instead of db/sample.sql; `./start.sh stop` stops all of it.
set -e
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/.run PORT=${PORT:-8080}
mkdir -p "$RUN"
for f in "$RUN"/*.pid; do [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null; rm -f "$f"; done
[ "$1" = stop ] && exit 0
dotnet build src -v q -nologo > "$RUN/build.log"
dotnet build stubs/SqlServerStub -v q -nologo >> "$RUN/build.log"
dotnet build stubs/SmtpStub -v q -nologo >> "$RUN/build.log"
nohup dotnet stubs/SqlServerStub/bin/Debug/net10.0/SqlServerStub.dll 1433 db/schema.sql "${1:-db/sample.sql}" > "$RUN/sql.log" 2>&1 &
echo $! > "$RUN/sql.pid"
# The SMTP stand-in's certificate, trusted by this machine and so by Mono; each gets a subject of
# its own, as Mono finds a trusted certificate by its subject.
if [ ! -f "$RUN/smtp.pfx" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost/OU=stand-in $(date +%s)" -addext subjectAltName=DNS:localhost \
    -keyout "$RUN/smtp.key" -out "$RUN/smtp.crt" 2> /dev/null
  openssl pkcs12 -export -in "$RUN/smtp.crt" -inkey "$RUN/smtp.key" -out "$RUN/smtp.pfx" -passout pass:
  cp "$RUN/smtp.crt" /usr/local/share/ca-certificates/portal-smtp-stand-in.crt
  update-ca-certificates > /dev/null
fi
# Mono's SmtpClient speaks TLS 1.0 only, which OpenSSL's defaults here refuse: the stand-in allows it.
printf 'openssl_conf = init\n[init]\nssl_conf = ssl\n[ssl]\nsystem_default = tls\n[tls]\nMinProtocol = TLSv1\nCipherString = DEFAULT@SECLEVEL=0\n' > "$RUN/openssl.cnf"
OPENSSL_CONF="$RUN/openssl.cnf" nohup dotnet stubs/SmtpStub/bin/Debug/net10.0/SmtpStub.dll 587 "$RUN/smtp.pfx" "$RUN/mail" > "$RUN/smtp.log" 2>&1 &
echo $! > "$RUN/smtp.pid"
for i in $(seq 30); do grep -q listening "$RUN/sql.log" && grep -q listening "$RUN/smtp.log" && break; sleep 1; done
cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN; fastcgi_temp_path $RUN; proxy_temp_path $RUN; uwsgi_temp_path $RUN; scgi_temp_path $RUN;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:9000 > "$RUN/site.log" 2>&1 &
echo $! > "$RUN/site.pid"
nginx -c "$RUN/nginx.conf"
for i in $(seq 60); do curl -sf -o /dev/null "http://127.0.0.1:$PORT/mLoginNew.aspx" && break; sleep 1; done
echo "Open http://127.0.0.1:$PORT/mLoginNew.aspx"
