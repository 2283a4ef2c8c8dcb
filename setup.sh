#!/usr/bin/env bash
# Installs what a new machine lacks (Mono, LINQ to SQL, Mono.Data.Sqlite, OpenSSH's sshd) and creates
# the local SFTP user of the tests and runs (splio, password splio). Run as root.
set -e
missing=""
for p in mono-devel libmono-system-data-linq4.0-cil libmono-sqlite4.0-cil openssh-server; do
  dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $missing
fi
id splio >/dev/null 2>&1 || useradd -m -s /bin/bash splio
echo splio:splio | chpasswd
mkdir -p /run/sshd
su splio -c 'mkdir -p ~/upload/archives ~/optout/traite ~/download/archives ~/download/logs'
