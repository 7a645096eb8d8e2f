#!/usr/bin/env bash
# Starts the page: installs what is missing, builds, starts the database and directory stand-ins
# with their start data, then Mono's FastCGI server behind nginx on 127.0.0.1:8080.
set -e
cd "$(dirname "$0")"
packages="mono-complete mono-fastcgi-server4 nginx mariadb-server odbc-mariadb unixodbc samba samba-ad-dc samba-ad-provision winbind"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -q >/dev/null
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends $packages >/dev/null
fi
dotnet build -v:q -nologo src/App.vbproj
bash stubs/database.sh
bash stubs/directory.sh
mkdir -p .run/nginx
# Started anew each time, so the site runs the build just made.
pkill -f fastcgi-mono-server4 && sleep 1
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 &
cat > .run/nginx/nginx.conf <<CONF
pid $PWD/.run/nginx/pid;
error_log $PWD/.run/nginx/error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080;
    root $PWD/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
if [ -f .run/nginx/pid ] && kill -0 "$(cat .run/nginx/pid)" 2>/dev/null; then
  nginx -p .run/nginx -c "$PWD/.run/nginx/nginx.conf" -s reload
else
  nginx -p .run/nginx -c "$PWD/.run/nginx/nginx.conf"
fi
for i in $(seq 60); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' -u 'CORP\secadmin:x' http://127.0.0.1:8080/addgroup.aspx)" = 200 ] && break
  sleep 2
done
echo "The page: http://127.0.0.1:8080/addgroup.aspx (sign in as CORP\\secadmin, any password)"
