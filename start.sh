#!/usr/bin/env bash
# Builds both sites and serves them at http://localhost:$PORT/adnetaspvb1/WebForm1.aspx and
# http://localhost:$PORT/adnetaspcs1/WebForm1.aspx (PORT defaults to 8080) until Ctrl-C.
# Debian's packages stand in for IIS: fastcgi-mono-server4 runs the sites, nginx in front passes
# *.aspx to it and serves the rest of wwwroot. The pages' c:\inetpub\wwwroot\... paths map, under
# MONO_IOMAP=all, to run/c:/inetpub/wwwroot, which holds the sites, datafiles and adpackages.
# With a command after it, it runs that command against the started sites, SITE_URL set to their
# address, then stops them and exits with the command's status.
set -eu
top=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
run=$top/run
www=$run/c:/inetpub/wwwroot
dotnet build "$top/001_adnetaspvb1/src"
dotnet build "$top/002_adnetaspcs1/src"
rm -rf "$run"
mkdir -p "$www/adpackages"
ln -s "$top/001_adnetaspvb1/src" "$www/adnetaspvb1"
ln -s "$top/002_adnetaspcs1/src" "$www/adnetaspcs1"
ln -s "$top/datafiles" "$www/datafiles"
cat > "$run/nginx.conf" <<CONF
user root;
daemon off;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
	include /etc/nginx/mime.types;
	access_log off;
	server {
		listen 127.0.0.1:$PORT;
		root $www;
		location ~ \.aspx\$ {
			include /etc/nginx/fastcgi_params;
			fastcgi_param PATH_INFO "";
			fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
			fastcgi_pass unix:$run/mono.sock;
		}
	}
}
CONF
trap 'kill $(jobs -p) 2>/dev/null' EXIT
(cd "$run" && MONO_IOMAP=all exec fastcgi-mono-server4 /socket=unix:"$run/mono.sock" \
	/applications=/adnetaspvb1:"$top/001_adnetaspvb1/src",/adnetaspcs1:"$top/002_adnetaspcs1/src") &
nginx -c "$run/nginx.conf" &
export SITE_URL=http://localhost:$PORT
for site in adnetaspvb1 adnetaspcs1; do
	for i in $(seq 120); do
		curl -sf "$SITE_URL/$site/WebForm1.aspx" >/dev/null && break
		sleep 1
	done
	echo "Serving $SITE_URL/$site/WebForm1.aspx"
done
if [ $# -gt 0 ]; then
	"$@"
else
	wait
fi
