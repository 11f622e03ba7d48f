#!/usr/bin/env bash
# Builds the solution and runs every test. Starts what the tests need and stops it afterwards:
# Xvfb (when DISPLAY is unset), the SMTP server, the SQL Server stand-in, and stubs/bin on PATH.
set -u
cd "$(dirname "$0")"
work=$(mktemp -d)
pids=()
stop() { [ ${#pids[@]} -eq 0 ] || kill "${pids[@]}" 2>/dev/null; wait 2>/dev/null; rm -rf "$work"; }
trap stop EXIT

free_port() { python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])'; }
wait_for_port() {
  for _ in $(seq 100); do (echo >"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.1; done
  echo "nothing answers on 127.0.0.1:$1" >&2; exit 1
}

export GALVARA_SMTP_PORT=$(free_port) GALVARA_SMTP_DIR="$work/mail"
/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$GALVARA_SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$GALVARA_SMTP_DIR" & pids+=($!)
wait_for_port "$GALVARA_SMTP_PORT"

sql_port=$(free_port)
export GALVARA_SQL_SERVER="127.0.0.1,$sql_port"
python3 stubs/sqlserver/tds_server.py "$sql_port" "$work/sqlserver.db" & pids+=($!)
wait_for_port "$sql_port"

export PATH="$PWD/stubs/bin:$PATH" GALVARA_NET_DIR="$work/net"

# -m:1 runs the test projects one after another: they share the display and its clipboard.
if [ -n "${DISPLAY:-}" ]; then
  dotnet test GalvaRa.sln -m:1
else
  xvfb-run -a -s "-screen 0 1024x768x24" dotnet test GalvaRa.sln -m:1
fi
