#!/usr/bin/env bash
# Builds the web site and serves it on 127.0.0.1 (nginx -> fastcgi-mono-server4), with the SQL Server
# stand-in behind it.
#   scripts/site.sh [start]   build, lay out ./site/, start the stand-in, fastcgi and nginx
#   scripts/site.sh install   the same, for a site before its install: web.config has no
#                             CONNECTION_STRING, so install.aspx shows the wizard instead of
#                             sending the visitor to default.aspx
#   scripts/site.sh stop      stop what start left running
# Settings (environment): SITE_PORT (8080), FCGI_PORT (9101), SQL_PORT (1433), DB_NAME (portal),
# DB_USER (sa), DB_PASS (sa), SITE_DIR (./site), RUN_DIR (./.run). Logs and pids are in RUN_DIR; the
# stand-in's databases in RUN_DIR/sqlserver/; the mail the site sends (SMTP stand-in, on a free port
# web.config names as MailServerIP) in RUN_DIR/mail/. Outside web addresses (the Oodle feed) and payment gateways
# reach their stand-ins through stubs/gateways/, the site's http_proxy. A stand-in or server that ends or
# is not listening in time, or whose port another process holds, stops the script, which prints its log.
# The web parts add their folders to SITE_PARTS and their projects to PROJECTS.
set -euo pipefail
cd "$(dirname "$0")/.."
ROOT=$PWD
SITE=${SITE_DIR:-$ROOT/site}
RUN=${RUN_DIR:-$ROOT/.run}
SITE_PORT=${SITE_PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9101}
SQL_PORT=${SQL_PORT:-1433}
DB_NAME=${DB_NAME:-portal}
DB_USER=${DB_USER:-sa}
DB_PASS=${DB_PASS:-sa}
PROJECTS=(001_ElnoVik/src/ElnoVik.vbproj 006_JalveTec/src/JalveTec.vbproj)
SITE_PARTS=(001_ElnoVik/site 006_JalveTec/site)
TOOLS=(003_AutoSubmit/src/AutoSubmit.vbproj 004_SiteMapGen/src/SiteMapGen.csproj)

stop_pid() {   # stop_pid NAME: ends the process whose id start wrote to .run/NAME.pid
    local f=$RUN/$1.pid
    if [ -f "$f" ]; then
        kill "$(cat "$f")" 2>/dev/null || true
        rm -f "$f"
    fi
}

stop() {
    if [ -f "$RUN/nginx.pid" ]; then nginx -c "$RUN/nginx.conf" -s quit 2>/dev/null || stop_pid nginx; fi
    stop_pid fastcgi
    stop_pid sqlserver
    stop_pid smtp
    stop_pid gateways
    stop_pid oodle
    sleep 1
}

fail() {   # fail NAME MESSAGE: stops what start left running and the script, with NAME's log
    echo "$2" >&2
    cat "$RUN/$1.log" >&2 2>/dev/null || true
    stop
    exit 1
}

alive() {   # alive NAME: the process start wrote to RUN_DIR/NAME.pid runs (or has written no pid yet)
    [ ! -f "$RUN/$1.pid" ] || kill -0 "$(cat "$RUN/$1.pid")" 2>/dev/null
}

port_free() {   # port_free PORT NAME: stops when another process already listens where NAME should
    if (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; then echo "127.0.0.1:$1 for $2 is taken by another process" >&2; stop; exit 1; fi
}

wait_port() {   # wait_port PORT NAME: until NAME listens on PORT; stops with its log when it ends or is late
    for _ in $(seq 1 60); do
        alive "$2" || fail "$2" "$2 ended before it listened on 127.0.0.1:$1 (log $RUN/$2.log):"
        if (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; then return 0; fi
        sleep 0.5
    done
    fail "$2" "$2 did not start on 127.0.0.1:$1 (log $RUN/$2.log):"
}

standin() {   # standin NAME COMMAND...: starts a stand-in and waits for its "READY <port>" line (READY_PORT)
    : >"$RUN/$1.log"
    "${@:2}" >"$RUN/$1.log" 2>&1 &
    echo $! >"$RUN/$1.pid"
    for _ in $(seq 1 150); do
        READY_PORT=$(sed -n 's/^READY //p' "$RUN/$1.log")
        [ -n "$READY_PORT" ] && return 0
        alive "$1" || fail "$1" "the $1 stand-in ended before it was ready (log $RUN/$1.log):"
        sleep 0.2
    done
    fail "$1" "the $1 stand-in was not ready in time (log $RUN/$1.log):"
}

case "${1:-start}" in
    stop) stop; exit 0 ;;
    start|install) ;;
    *) echo "usage: $0 [start|install|stop]" >&2; exit 2 ;;
esac
stop
mkdir -p "$RUN/sqlserver" "$RUN/nginx-tmp" "$RUN/mail"

# Build the web projects and the desktop tools (one build of the solution, whose target for a project is its path
# without the extension) and lay out the site root.
TARGETS=$(printf '%s;' "${PROJECTS[@]%.*}" "${TOOLS[@]%.*}")
dotnet build Enterprise.sln -nologo -v q -c Debug "-t:${TARGETS//\//\\}" >"$RUN/build.log" 2>&1 || { cat "$RUN/build.log"; exit 1; }
# start keeps what the site wrote under its root (uploads, portal and member folders, layouts saved by Customize
# Layout: a file newer than its source stays); install begins empty.
[ "${1:-start}" = install ] && rm -rf "$SITE"
mkdir -p "$SITE/bin" "$SITE/attachments/sql"
for p in "${PROJECTS[@]}"; do cp "$(dirname "$p")"/bin/Debug/*.dll "$SITE/bin/"; done
for d in "${SITE_PARTS[@]}"; do cp -ru "$d"/. "$SITE/"; done
# The desktop tools the admin's Search Optimization page offers: each program and the files it reads beside it.
(cd 003_AutoSubmit/src/bin/Debug && python3 -m zipfile -c "$SITE/cwadmin/autosubmit.zip" AutoSubmit.exe AutoSubmit.exe.config directories.csv pricing.csv)
(cd 004_SiteMapGen/src/bin/Debug && python3 -m zipfile -c "$SITE/cwadmin/sitemap.zip" SiteMapGen.exe SiteMapGen.exe.config Scripting.dll filter.cfg)

# SMTP stand-in: the mail the site sends is kept as files in RUN_DIR/mail/.
standin smtp python3 stubs/smtp/server.py --port 0 --dir "$RUN/mail"
MAIL_PORT=$READY_PORT

CONN="DATABASE=$DB_NAME;SERVER=127.0.0.1,$SQL_PORT;user id=$DB_USER;PASSWORD=$DB_PASS;"
[ "${1:-start}" = install ] && CONN_LINE="" || CONN_LINE="<add key=\"CONNECTION_STRING\" value=\"$CONN\" />"
cat >"$SITE/web.config" <<EOF
<?xml version="1.0"?>
<configuration>
  <appSettings>
    $CONN_LINE
    <add key="CONNECTION_DATABASETYPE" value="OleDb" />
    <add key="PortalID" value="0" />
    <add key="MailServerIP" value="127.0.0.1:$MAIL_PORT" />
  </appSettings>
  <system.web>
    <compilation debug="true" defaultLanguage="C#" />
    <customErrors mode="Off" />
    <globalization requestEncoding="utf-8" responseEncoding="utf-8" />
    <pages validateRequest="false" />
    <httpRuntime maxRequestLength="200192" requestValidationMode="2.0" />
    <!-- The install page is a page of its own; every other .aspx is a portal page (pages.tsv). -->
    <httpHandlers>
      <add verb="*" path="install.aspx" type="System.Web.UI.PageHandlerFactory" />
      <add verb="*" path="*.aspx" type="JalveTec.clsPageHandler, JalveTec" />
    </httpHandlers>
    <httpModules>
      <add name="RewriteURL" type="JalveTec.clsRewriteModule, JalveTec" />
    </httpModules>
  </system.web>
</configuration>
EOF

# SQL Server stand-in.
port_free "$SQL_PORT" sqlserver
standin sqlserver python3 stubs/sqlserver/server.py --port "$SQL_PORT" --dir "$RUN/sqlserver"

# Oodle category feed stand-in (the feed is an outside service), reached through the proxy below.
standin oodle python3 stubs/oodle/server.py --port 0
OODLE_PORT=$READY_PORT

# Payment gateway stand-in, the portal's HTTP proxy: no call leaves the machine (stubs/gateways; its port
# is the READY line of RUN_DIR/gateways.log); the hosts of the other outside services are handed on to
# their stand-ins. It ends the https tunnels to Authorize.Net itself, with a certificate made here that
# only the site's process trusts (its Mono certificate store is under RUN_DIR/config).
if [ ! -f "$RUN/gateways/cert.pem" ]; then
    mkdir -p "$RUN/gateways"
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Authorize.Net stand-in" \
        -addext "subjectAltName=DNS:secure.authorize.net,DNS:api.authorize.net" \
        -keyout "$RUN/gateways/key.pem" -out "$RUN/gateways/cert.pem" >"$RUN/gateways/cert.log" 2>&1 &&
    XDG_CONFIG_HOME=$RUN/config cert-sync --user "$RUN/gateways/cert.pem" >>"$RUN/gateways/cert.log" 2>&1 ||
        { rm -f "$RUN/gateways/cert.pem"; fail gateways/cert "the gateway stand-in's certificate was not made:"; }
fi
standin gateways python3 stubs/gateways/server.py --port 0 --route developer.oodle.com="$OODLE_PORT" \
    --cert "$RUN/gateways/cert.pem" --key "$RUN/gateways/key.pem"
PROXY=http://127.0.0.1:$READY_PORT

# ASP.NET through fastcgi.
port_free "$FCGI_PORT" fastcgi
http_proxy=$PROXY https_proxy=$PROXY no_proxy=127.0.0.1,localhost XDG_CONFIG_HOME=$RUN/config MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:"$FCGI_PORT" \
    /printlog=False >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
wait_port "$FCGI_PORT" fastcgi

# nginx: static files from the site root, .aspx to fastcgi.
cat >"$RUN/nginx.conf" <<EOF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events { worker_connections 64; }
http {
    include /etc/nginx/mime.types;
    access_log $RUN/nginx-access.log;
    client_body_temp_path $RUN/nginx-tmp/body;
    fastcgi_temp_path $RUN/nginx-tmp/fastcgi;
    proxy_temp_path $RUN/nginx-tmp/proxy;
    uwsgi_temp_path $RUN/nginx-tmp/uwsgi;
    scgi_temp_path $RUN/nginx-tmp/scgi;
    client_max_body_size 200m;
    server {
        listen 127.0.0.1:$SITE_PORT;
        root $SITE;
        index default.aspx install.aspx;
        location ~* (^/bin/|web\.config$) { deny all; }
        # A folder's page is its default.aspx, on disk or not: a portal's friendly "/name/" reaches the
        # rewrite module that way. A missing file (a picture the skin names) is nginx's own 404, not one
        # more request of the visitor's session for Mono, which under such bursts now and then gives a
        # request a new session and so logs the visitor out.
        location / { try_files \$uri @folder; }
        location @folder { rewrite ^([^.]*?)/?\$ \$1/default.aspx last; return 404; }
        location ~* \.(aspx|ashx|asmx|axd)$ {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_read_timeout 600;
        }
    }
}
EOF
port_free "$SITE_PORT" nginx
nginx -c "$RUN/nginx.conf"
wait_port "$SITE_PORT" nginx
echo "site: http://127.0.0.1:$SITE_PORT/install.aspx  (SQL Server stand-in on 127.0.0.1:$SQL_PORT, database $DB_NAME)"
