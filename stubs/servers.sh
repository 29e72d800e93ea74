# Sourced by tests/run and example/run: starts and stops the servers that the library talks to.
#   SMTP: Debian's aiosmtpd on 127.0.0.1:$SMTP_PORT, its Mailbox handler writing to the Maildir $MAILDIR.
#   SQL Server: the stand-in in stubs/SqlServer on 127.0.0.1:$SQL_PORT, catalog LanviLix made from
#   db/schema.sql and db/rows.sql in $RUN_DIR/data.
# The ports are the ones the shipped Ixletec.INI names.
: "${SMTP_PORT:=10025}"
: "${SQL_PORT:=11433}"
: "${RUN_DIR:=$(mktemp -d /tmp/lanvilix.XXXXXX)}"
MAILDIR="$RUN_DIR/mail"
export SMTP_PORT SQL_PORT MAILDIR RUN_DIR
SERVER_PIDS=""

wait_port() { # $1 = port: waits until something listens there
  for _ in $(seq 1 100); do
    (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
    sleep 0.2
  done
  echo "nothing listens on 127.0.0.1:$1" >&2; return 1
}

start_servers() {
  mkdir -p "$MAILDIR/tmp" "$MAILDIR/new" "$MAILDIR/cur"
  /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$MAILDIR" &
  SERVER_PIDS="$SERVER_PIDS $!"
  mkdir -p "$RUN_DIR/data"
  cat db/schema.sql db/rows.sql | sqlite3 "$RUN_DIR/data/LanviLix.db" || return 1
  MONO_IOMAP=all mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$SQL_PORT" "$RUN_DIR/data" &
  SERVER_PIDS="$SERVER_PIDS $!"
  wait_port "$SMTP_PORT" && wait_port "$SQL_PORT"
}

stop_servers() {
  [ -n "$SERVER_PIDS" ] && kill $SERVER_PIDS 2>/dev/null
  wait 2>/dev/null
  rm -rf "$RUN_DIR"
}

build_all() {
  dotnet build LanviLix.sln -nologo -v q -clp:ErrorsOnly
}
