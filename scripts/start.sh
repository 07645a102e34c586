#!/usr/bin/env bash
# Starts MariaDB (with the schema), the licensing stand-in, fastcgi-mono-server4 and nginx for the site,
# all on 127.0.0.1, after building everything (Security.slnx). Everything lives in run/:
# run/site = site root, run/data = working directory (every C:\NinjaAutoprovAppData\... path is a plain name there).
# Leaves them running with their pids in run/; scripts/stop.sh stops them.
set -e
cd "$(dirname "$0")/.."
dotnet build Security.slnx -nologo -v q > /dev/null || { echo "The build failed: dotnet build Security.slnx" >&2; exit 1; }
run=$(pwd)/run
DB_PORT=${DB_PORT:-33061} SITE_PORT=${SITE_PORT:-8088} FASTCGI_PORT=${FASTCGI_PORT:-9123} LICENSING_PORT=${LICENSING_PORT:-8089}
app='C:\NinjaAutoprovAppData\'
mkdir -p "$run/data/$app" "$run/nginx"

# The precompiled site: bin (DLLs and .compiled files), web.config, PrecompiledApp.config, App_Data.
rm -rf "$run/site" && mkdir "$run/site"
cp -r 002_ASP/src/bin 002_ASP/src/App_Data 002_ASP/src/web.config 002_ASP/src/PrecompiledApp.config "$run/site/"

# MariaDB in its own datadir; root logs in over the socket, the site as autoprov over TCP.
sock=$run/mysql.sock
[ -d "$run/mysql/mysql" ] || mariadb-install-db --datadir="$run/mysql" --user="$(id -un)" > "$run/mysql-install.log" 2>&1
nohup mariadbd --datadir="$run/mysql" --user="$(id -un)" --port="$DB_PORT" --bind-address=127.0.0.1 --skip-name-resolve \
  --socket="$sock" --pid-file="$run/mysqld.pid" --log-error="$run/mysqld.log" > /dev/null 2>&1 &
for i in $(seq 60); do mariadb-admin --socket="$sock" ping > /dev/null 2>&1 && break; sleep 0.5; done
mariadb --socket="$sock" -e "DROP DATABASE IF EXISTS autoprov; CREATE DATABASE autoprov;
  CREATE USER IF NOT EXISTS autoprov@'127.0.0.1' IDENTIFIED BY 'autoprov'; GRANT ALL ON autoprov.* TO autoprov@'127.0.0.1';"
mariadb --socket="$sock" autoprov < 001_AutoprovLibs/src/Database/schema.sql

# What the code reads in its working directory.
cat > "$run/data/${app}config.ini" <<EOF
<NinjaAutoprov>
  <AppCheckDB>true</AppCheckDB>
  <dbConnections>
    <dbConnection>
      <Index>0</Index>
      <ID>main</ID>
      <Type>MySQL</Type>
      <ConnectionString>Server=127.0.0.1;Port=$DB_PORT;Database=autoprov;User ID=autoprov;Password=autoprov</ConnectionString>
    </dbConnection>
  </dbConnections>
</NinjaAutoprov>
EOF
cp 002_ASP/src/App_Data/config_data.xml "$run/data/${app}config_data.xml"
cp stubs/Tools/verpatch.exe stubs/Tools/signtool.exe "$run/data/$app/"
# Mono starts a program by its path with "\" turned into "/", and looks for the file under both names.
mkdir -p "$run/data/C:" && ln -sfn "../$app" "$run/data/C:/NinjaAutoprovAppData"

lic=stubs/LicensingService/bin/Debug/net48/LicensingService.exe
if [ -f "$lic" ]; then
  nohup mono "$lic" "$LICENSING_PORT" > "$run/licensing.log" 2>&1 &
  echo $! > "$run/licensing.pid"
fi

(cd "$run/data" && exec nohup fastcgi-mono-server4 /applications=/:"$run/site/" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" > "$run/fastcgi.log" 2>&1) &
echo $! > "$run/fastcgi.pid"

cat > "$run/nginx.conf" <<EOF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log $run/nginx-access.log;
  client_body_temp_path $run/nginx/body;
  proxy_temp_path $run/nginx/proxy;
  fastcgi_temp_path $run/nginx/fastcgi;
  uwsgi_temp_path $run/nginx/uwsgi;
  scgi_temp_path $run/nginx/scgi;
  server {
    listen 127.0.0.1:$SITE_PORT;
    root $run/site;
    location / {
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF
nginx -c "$run/nginx.conf" -p "$run/nginx" -e "$run/nginx-error.log"

url=http://127.0.0.1:$SITE_PORT/
for i in $(seq 120); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' "${url}software.aspx")" = 200 ] && { echo "Site running at $url"; exit 0; }
  sleep 1
done
echo "The site did not answer at ${url}software.aspx (see run/*.log)" >&2
exit 1
