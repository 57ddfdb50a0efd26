#!/usr/bin/env bash
# Builds the site and the stand-ins, creates the database from src/Database/Schema.sql when absent,
# starts every service on 127.0.0.1 and prints the site's URL.
#   ./start.sh        start (./start.sh stop stops what it started)
#   ./start.sh test   start, run the tests, stop; exits with the tests' status
set -u
cd "$(dirname "$0")"
ROOT=$(pwd); RUN=$ROOT/run
export MONO_IOMAP=all PATH=$ROOT/stubs/vbnc:$PATH

stop() {
    [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null
    for pid in "$RUN"/*.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null; rm -f "$pid"; done
    return 0
}
[ "${1:-}" = stop ] && { stop; exit 0; }

wait_port() { # host port name
    for _ in $(seq 1 60); do (exec 3<>"/dev/tcp/$1/$2") 2>/dev/null && return 0; sleep 1; done
    echo "start: $3 did not open port $2 (see $RUN/$3.log)"; exit 1
}
background() { # name command...
    local name=$1; shift
    "$@" > "$RUN/$name.log" 2>&1 &
    echo $! > "$RUN/$name.pid"
}

stop
mkdir -p "$RUN/certs" "$RUN/maildir/tmp" "$RUN/maildir/new" "$RUN/maildir/cur"
for project in src/PasswordstateMobile.vbproj stubs/SqlServer/SqlServer.vbproj stubs/Services/Services.vbproj; do
    dotnet build "$project" -nologo -v q > "$RUN/build.log" 2>&1 || { cat "$RUN/build.log"; exit 1; }
done

# the stand-ins' TLS certificate (nginx on 8443). Mono's store is rebuilt from the system roots and this certificate
# alone: a stand-in certificate of an earlier checkout, with the same subject, would be taken as the issuer instead.
[ -f "$RUN/certs/standin.crt" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj /CN=127.0.0.1 \
    -addext subjectAltName=IP:127.0.0.1 -keyout "$RUN/certs/standin.key" -out "$RUN/certs/standin.crt" 2>/dev/null
cat /etc/ssl/certs/ca-certificates.crt "$RUN/certs/standin.crt" > "$RUN/certs/mono-trust.crt"
rm -rf /usr/share/.mono/certs/Trust /usr/share/.mono/new-certs/Trust
cert-sync --quiet "$RUN/certs/mono-trust.crt"

new_db=0; [ -f "$RUN/vault.db" ] || new_db=1
background sqlserver mono stubs/SqlServer/bin/SqlServer.exe 14330 "$RUN/vault.db" src/Database/Schema.sql
wait_port 127.0.0.1 14330 sqlserver
[ $new_db = 1 ] && sqlite3 "$RUN/vault.db" "INSERT INTO AuthorisedWebServers (WebServerName) VALUES ('$(hostname)');"

# SafeNet service URLs (primary, fail-over) in Mono's emulated registry, read by stubs/CRYPTOCard
reg="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/cryptocard/blackshield id/bsidapi"
mkdir -p "$reg" && printf '<values>\n<value name="ServiceURL" type="string">http://127.0.0.1:8085/safenet</value>\n<value name="ServiceURL2" type="string">http://127.0.0.1:8085/safenet-failover</value>\n</values>\n' > "$reg/values.xml"

background services mono stubs/Services/bin/Services.exe 8085 stubs/Services/data
background smtp /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$RUN/maildir"
stubs/freeradius/start.sh || exit 1
background fastcgi fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000
sed -e "s|@ROOT@|$ROOT|g" -e "s|@RUN@|$RUN|g" host/nginx.conf > "$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf"
wait_port 127.0.0.1 8085 services
wait_port 127.0.0.1 9000 fastcgi
wait_port 127.0.0.1 8080 nginx
curl -s -o /dev/null --max-time 300 http://127.0.0.1:8080/Account/Login   # the first request compiles the views
echo "Site: http://127.0.0.1:8080/"

if [ "${1:-}" = test ]; then
    dotnet test tests/PasswordstateMobile.Tests.vbproj -nologo; status=$?
    stop
    exit $status
fi
