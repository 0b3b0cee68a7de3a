#!/usr/bin/env bash
# Starts what the program talks to, all on 127.0.0.1 (PostgreSQL behind the SQL Server stand-in,
# an SMTP server and the outside systems' stand-ins from stubs/), then the program:
#   ./start.sh /config | /manual | service
# Run `bash .ci/run` once first: it installs the packages and builds everything.
set -u
cd "$(dirname "$0")"
bin=PelneLor/bin/Debug/net48
mkdir -p run

service postgresql start >/dev/null
su postgres -c "psql -q -c \"ALTER USER postgres PASSWORD 'postgres'\"" >/dev/null
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 >run/sqlserver.log 2>&1 &
python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox run/mail >run/smtp.log 2>&1 &
mono stubs/WooCommerce/bin/Debug/net48/WooCommerceStub.exe 8089 >run/woocommerce.log 2>&1 &
mono stubs/Shopify/bin/Debug/net48/Shopify.exe 5081 >run/shopify.log 2>&1 &
mono stubs/Spotless/bin/Debug/net48/Spotless.exe 5090 spotless spotless run/spotless >run/spotless.log 2>&1 &
mono stubs/OAuth2/bin/Debug/net48/OAuth2StandIn.exe 5091 sender@example.test run/oauth2 >run/oauth2.log 2>&1 &
mono stubs/SmsWebOrders/bin/Debug/net48/SmsWebOrders.exe 5080 >run/smsweborders.log 2>&1 &
trap 'kill $(jobs -p) 2>/dev/null' EXIT
sleep 2

case "${1:-service}" in
  service) rm -f run/PelneLor.lock
           mono-service -l:run/PelneLor.lock --no-daemon $bin/PelneLor.exe ;;
  *) if [ -n "${DISPLAY:-}" ]; then mono $bin/PelneLor.exe "$1"; else xvfb-run -a mono $bin/PelneLor.exe "$1"; fi ;;
esac
