#!/bin/bash
# Starts MariaDB with the schema and builds. `./run.sh test` then runs the tests; `./run.sh start`
# loads the sample data and serves src/ at http://127.0.0.1:8080 (nginx before mono-fastcgi-server4).
set -e
cd "$(dirname "$0")"
service mariadb start
mysql < db/schema.sql
(cd src && npm ci --no-audit --no-fund)
dotnet build src/App.vbproj
[ "$1" = test ] && exec dotnet test tests
mysql licensing < db/sample.sql
# LoadJS reads Path.Combine("C:\NinjaAutoprovAppData\", …), a relative path under Mono.
mkdir -p '.run/C:\NinjaAutoprovAppData\'
cp db/extern_scheme_definitions.xml '.run/C:\NinjaAutoprovAppData\/'
cat > .run/nginx.conf <<CONF
pid $PWD/.run/nginx.pid;
error_log $PWD/.run/nginx.log;
events {}
http {
  include /etc/nginx/mime.types;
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
cd .run
nohup fastcgi-mono-server4 /applications=/:"$OLDPWD/src" /socket=tcp:127.0.0.1:9000 > fastcgi.log 2>&1 &
nginx -c "$PWD/nginx.conf"
echo "Serving http://127.0.0.1:8080/signin.axd?guid=agent1&rights=131"
