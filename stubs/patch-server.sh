#!/usr/bin/env bash
# Stand-in for the patch server patch-server.example: Debian's nginx serving FOLDER over HTTPS
# on 127.0.0.1:443 as https://patch-server.example/bbsv2/patch/, with a CA of its own that the
# system (and through ca-certificates-mono, Mono) trusts. Needs root.
# Usage: patch-server.sh start FOLDER | stop
set -eu
name=patch-server.example
state=/tmp/patch-server
conf=$state/nginx.conf
trusted=/usr/local/share/ca-certificates/patch-server-stand-in.crt

stop() {
  if [ -f "$state/nginx.pid" ]; then nginx -c "$conf" -s stop 2>/dev/null || true; fi
  rm -f "$state/nginx.pid"
  grep -v " $name\$" /etc/hosts > "$state.hosts" || true
  cat "$state.hosts" > /etc/hosts && rm -f "$state.hosts"
}

case "${1:-}" in
start)
  folder=$(cd "${2:?usage: patch-server.sh start FOLDER}" && pwd)
  stop
  mkdir -p "$state"
  if ! cmp -s "$state/ca.crt" "$trusted"; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Patch server stand-in CA" \
      -keyout "$state/ca.key" -out "$state/ca.crt" 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -subj "/CN=$name" \
      -keyout "$state/server.key" -out "$state/server.csr" 2>/dev/null
    printf 'subjectAltName=DNS:%s\n' "$name" > "$state/ext"
    openssl x509 -req -in "$state/server.csr" -CA "$state/ca.crt" -CAkey "$state/ca.key" \
      -CAcreateserial -days 3650 -extfile "$state/ext" -out "$state/server.crt" 2>/dev/null
    cp "$state/ca.crt" "$trusted"
    update-ca-certificates >/dev/null 2>&1
  fi
  cat > "$conf" <<CONF
pid $state/nginx.pid;
error_log $state/error.log;
events {}
http {
  access_log off;
  types { application/octet-stream exe; text/plain txt; }
  server {
    listen 127.0.0.1:443 ssl;
    server_name $name;
    ssl_certificate $state/server.crt;
    ssl_certificate_key $state/server.key;
    location /bbsv2/patch/ { alias $folder/; }
  }
}
CONF
  nginx -c "$conf"
  echo "127.0.0.1 $name" >> /etc/hosts
  ;;
stop) stop ;;
*) echo "usage: patch-server.sh start FOLDER | stop" >&2; exit 2 ;;
esac
