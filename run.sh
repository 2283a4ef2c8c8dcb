#!/usr/bin/env bash
# Starts what a run needs - the SQL Server stand-in (schema, then $SEED if set; $DB_FILE keeps the
# database in that SQLite file) and an sshd on loopback - runs one job of the example, then stops both.
# Usage: [SEED=file.sql] [DB_FILE=detail.db] bash run.sh JOB [ARGS...]
set -u
cd "$(dirname "$0")"
dotnet build -v q --nologo RenvaVik.slnx >/dev/null || exit 1
DB_PORT=${DB_PORT:-1433} SSH_PORT=${SSH_PORT:-2222}
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$DB_PORT" src/Detail.sql ${SEED:-} ${DB_FILE:+--db "$DB_FILE"} >/dev/null &
db=$!
keys=$(mktemp -d)
ssh-keygen -q -t ed25519 -N '' -f "$keys/key"
echo "[localhost]:$SSH_PORT $(cat "$keys/key.pub")" >"$keys/known_hosts"
/usr/sbin/sshd -D -f /dev/null -h "$keys/key" -p "$SSH_PORT" -o ListenAddress=127.0.0.1 \
  -o "Subsystem=sftp internal-sftp" -o PidFile=none -o UsePAM=no &
ssh=$!
trap 'kill $db $ssh; rm -rf "$keys"' EXIT
for port in "$DB_PORT" "$SSH_PORT"; do
  for i in $(seq 50); do (echo >"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
done
RENVAVIK_DB="Data Source=localhost,$DB_PORT;Initial Catalog=Detail;User ID=renvavik;Password=renvavik;Encrypt=False" \
  SPLIO_FTP_PORT=$SSH_PORT SPLIO_FTP_KNOWN_HOSTS="$keys/known_hosts" mono example/bin/Debug/net48/Example.exe "$@"
