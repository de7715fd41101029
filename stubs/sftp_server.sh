#!/usr/bin/env bash
# Stand-in for the SFTP server that receives the daily statistics reports: Debian's OpenSSH sshd,
# run on 127.0.0.1 only, on the port given as first argument, with its own sshd_config and host
# keys in /tmp/em-sftp-PORT (the system's port 22 service is neither used nor started), and a
# password login made for the run. Idempotent: a second call keeps the running server and user.
#   bash stubs/sftp_server.sh PORT        (needs root; installs openssh-server if missing)
# User and password: EM_SFTP_USER / EM_SFTP_PASSWORD, else emreport / emreport-pass (the values
# the tests use when their EM_SFTP_* variables are unset).
set -euo pipefail
PORT="${1:?usage: sftp_server.sh PORT}"
SFTP_USER="${EM_SFTP_USER:-emreport}"
SFTP_PASSWORD="${EM_SFTP_PASSWORD:-emreport-pass}"
DIR="/tmp/em-sftp-$PORT"

if [ ! -x /usr/sbin/sshd ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq
  # policy-rc.d 101 keeps the package from starting the system's sshd on port 22.
  OWN_POLICY=""
  if [ ! -e /usr/sbin/policy-rc.d ]; then
    printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d && chmod +x /usr/sbin/policy-rc.d && OWN_POLICY=1
  fi
  apt-get install -y -qq openssh-server >/dev/null
  [ -z "$OWN_POLICY" ] || rm -f /usr/sbin/policy-rc.d
fi

if ! id "$SFTP_USER" >/dev/null 2>&1; then
  useradd -m -s /usr/sbin/nologin "$SFTP_USER"
fi
echo "$SFTP_USER:$SFTP_PASSWORD" | chpasswd

mkdir -p "$DIR" /run/sshd
chmod 755 /run/sshd
[ -f "$DIR/host_ed25519" ] || ssh-keygen -q -t ed25519 -N '' -f "$DIR/host_ed25519"
cat > "$DIR/sshd_config" <<CONF
ListenAddress 127.0.0.1
Port $PORT
HostKey $DIR/host_ed25519
PidFile $DIR/sshd.pid
PasswordAuthentication yes
KbdInteractiveAuthentication no
PubkeyAuthentication no
PermitRootLogin no
UsePAM no
AllowUsers $SFTP_USER
Subsystem sftp internal-sftp
ForceCommand internal-sftp
CONF

if [ -f "$DIR/sshd.pid" ] && kill -0 "$(cat "$DIR/sshd.pid")" 2>/dev/null; then
  echo "sshd already running (pid $(cat "$DIR/sshd.pid"))"
else
  /usr/sbin/sshd -f "$DIR/sshd_config" -E "$DIR/sshd.log"
  for _ in $(seq 50); do [ -s "$DIR/sshd.pid" ] && break; sleep 0.1; done
  echo "sshd started (pid $(cat "$DIR/sshd.pid"))"
fi
echo "SFTP server: host 127.0.0.1 port $PORT user $SFTP_USER password $SFTP_PASSWORD home /home/$SFTP_USER config $DIR/sshd_config log $DIR/sshd.log"
