#!/bin/bash
# Starts the local servers that the network monitor tests check (HTTPS on 127.0.0.1:8443, anonymous FTP on :2121,
# LDAP on :3389), configured in a temp folder; "stop <folder>" ends them. Prints the folder.
set -e
if [ "$1" = stop ]; then
    kill $(cat "$2"/*.pid) 2>/dev/null || true
    exit 0
fi
D=$(mktemp -d /tmp/alvara-servers.XXXXXX) && chmod 755 "$D" && mkdir -p "$D/ftp" "$D/empty" && echo hello > "$D/ftp/readme.txt"
openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj /CN=localhost -keyout "$D/key.pem" -out "$D/cert.pem" 2>/dev/null
cat > "$D/nginx.conf" <<CONF
daemon on; pid $D/nginx.pid; error_log $D/nginx.log;
events {}
http { access_log off; client_body_temp_path $D;
  server { listen 127.0.0.1:8443 ssl; ssl_certificate $D/cert.pem; ssl_certificate_key $D/key.pem; location / { return 200 "ok\n"; } } }
CONF
printf '%s\n' listen=YES listen_address=127.0.0.1 listen_port=2121 background=NO anonymous_enable=YES local_enable=NO \
  "anon_root=$D/ftp" "secure_chroot_dir=$D/empty" seccomp_sandbox=NO > "$D/vsftpd.conf"
echo "pidfile $D/slapd.pid" > "$D/slapd.conf"
nginx -c "$D/nginx.conf"
vsftpd "$D/vsftpd.conf" > /dev/null 2>&1 &
echo $! > "$D/vsftpd.pid"
slapd -f "$D/slapd.conf" -h ldap://127.0.0.1:3389/
echo "$D"
