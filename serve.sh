#!/usr/bin/env bash
# Serves a page folder on 127.0.0.1:PORT: fastcgi-mono-server4 behind nginx, in the foreground.
# Usage: ./serve.sh FOLDER PORT   (Ctrl-C or TERM ends both servers)
set -eu
[ $# -eq 2 ] || { echo "usage: $0 FOLDER PORT" >&2; exit 2; }
dir=$(cd "$1" && pwd)
port=$2
for project in "$dir"/*.csproj; do
	[ -f "$project" ] && dotnet build "$project" -nologo -v q
done
run=$(mktemp -d)
if [ "$(id -u)" = 0 ]; then user="user root;"; else user=""; fi
cat > "$run/nginx.conf" <<CONF
daemon off;
$user
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
	access_log off;
	client_body_temp_path $run/body;
	fastcgi_temp_path $run/fastcgi;
	proxy_temp_path $run/proxy;
	uwsgi_temp_path $run/uwsgi;
	scgi_temp_path $run/scgi;
	server {
		listen 127.0.0.1:$port;
		root $dir;
		location / {
			include /etc/nginx/fastcgi_params;
			fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
			fastcgi_param PATH_INFO "";
			fastcgi_pass unix:$run/mono.sock;
		}
	}
}
CONF
fastcgi-mono-server4 /applications=/:"$dir" /socket=unix:"$run/mono.sock" &
mono=$!
nginx -e "$run/error.log" -c "$run/nginx.conf" &
web=$!
trap 'kill $mono $web 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
echo "Serving $dir at http://127.0.0.1:$port/"
wait
