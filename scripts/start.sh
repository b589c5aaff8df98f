#!/usr/bin/env bash
# Builds, then starts on 127.0.0.1: the SQL Server stand-in (14330), the platform stand-in (8081),
# python3-aiosmtpd as the SMTP server (8025, mail kept in run/mail), and the web application on
# fastcgi-mono-server4 (9001) behind nginx: http://127.0.0.1/wechat/
# Stop with scripts/stop.sh. Logs and data under run/.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/run
WEB=$ROOT/001_WeChat/src/WeChat
bash "$ROOT/scripts/stop.sh" >/dev/null 2>&1 || true
mkdir -p "$RUN/mail/new" "$RUN/mail/cur" "$RUN/mail/tmp" "$RUN/platform" "$RUN/nginx"
if [ -z "$NO_BUILD" ]; then
  dotnet build "$ROOT/001_WeChat/src/App.vbproj" -nologo -v q
  dotnet build "$ROOT/stubs/SqlServer" -nologo -v q -o "$RUN/bin/SqlServer"
  dotnet build "$ROOT/stubs/Platform" -nologo -v q -o "$RUN/bin/Platform"
  (cd "$WEB" && npm install --no-audit --no-fund --silent)
fi
rm -f "$RUN/wechat.db"
cd "$RUN"
nohup dotnet "$RUN/bin/SqlServer/SqlServer.dll" 14330 "$WEB/App_Data/WeChat.sql" "$RUN/wechat.db" > sqlserver.log 2>&1 & echo $! > sqlserver.pid
nohup dotnet "$RUN/bin/Platform/Platform.dll" 8081 "$RUN/platform" > platform.log 2>&1 & echo $! > platform.pid
nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:8025 -c aiosmtpd.handlers.Mailbox "$RUN/mail" > smtp.log 2>&1 & echo $! > smtp.pid
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/wechat:"$WEB" /socket=tcp:127.0.0.1:9001 > fastcgi.log 2>&1 & echo $! > fastcgi.pid
sed -e "s|@RUN@|$RUN|g" "$ROOT/scripts/nginx.conf" > "$RUN/nginx/nginx.conf"
nginx -c "$RUN/nginx/nginx.conf" -p "$RUN/nginx"
for i in $(seq 1 60); do
  curl -s -o /dev/null http://127.0.0.1:8081/ && curl -s -o /dev/null "http://127.0.0.1/wechat/login.aspx" && break
  sleep 1
done
echo "site: http://127.0.0.1/wechat/login.aspx"
