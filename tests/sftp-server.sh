#!/usr/bin/env bash
# Starts Debian's OpenSSH server on 127.0.0.1:22 for the tests and tries: a password account
# chrooted to a folder whose /HPR it may write, as the code's remote paths start at /HPR.
# Safe to run again: it installs what is missing and restarts its own server.
set -euo pipefail

SFTP_USER=gsfclients
SFTP_PASSWORD=InfoRennevan-Test1
SFTP_ROOT=/srv/inforennevan-sftp
CONFIG=/etc/ssh/sshd_config_inforennevan
PIDFILE=/run/sshd-inforennevan.pid

command -v sshd >/dev/null || { apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq openssh-server >/dev/null; }
id "$SFTP_USER" >/dev/null 2>&1 || useradd --no-create-home --shell /usr/sbin/nologin "$SFTP_USER"
echo "$SFTP_USER:$SFTP_PASSWORD" | chpasswd

# The chroot must belong to root; only /HPR is the account's.
mkdir -p "$SFTP_ROOT/HPR" /run/sshd
chown root:root "$SFTP_ROOT" && chmod 755 "$SFTP_ROOT"
chown "$SFTP_USER" "$SFTP_ROOT/HPR"
ssh-keygen -A >/dev/null

cat > "$CONFIG" <<CONF
ListenAddress 127.0.0.1
Port 22
PidFile $PIDFILE
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
PermitRootLogin no
Subsystem sftp internal-sftp
Match User $SFTP_USER
    ChrootDirectory $SFTP_ROOT
    ForceCommand internal-sftp
    AllowTcpForwarding no
CONF

if [ -f "$PIDFILE" ] && kill "$(cat "$PIDFILE")" 2>/dev/null; then sleep 1; fi
/usr/sbin/sshd -f "$CONFIG"
echo "SFTP server on 127.0.0.1:22, user $SFTP_USER, root $SFTP_ROOT"
