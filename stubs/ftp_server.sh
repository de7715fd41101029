#!/bin/sh
# Stand-in for the FTP server that OCPP UpdateFirmware / GetDiagnostics locations point at:
# Debian's vsftpd on 127.0.0.1:2121 only, user emftp (password emftp), FTP root /srv/emftp,
# so locations read ftp://emftp:emftp@127.0.0.1:2121/<path>. Installs vsftpd if missing (root),
# then starts it unless it is already running; its pid is kept in /run/em-vsftpd.pid.
set -e
if ! command -v vsftpd >/dev/null 2>&1 && ! [ -x /usr/sbin/vsftpd ]; then
  # Keep the package's own service (all interfaces, port 21) from starting during the install.
  if [ -e /usr/sbin/policy-rc.d ]; then guard=; else guard=1; printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d; chmod +x /usr/sbin/policy-rc.d; fi
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q vsftpd
  [ -z "$guard" ] || rm -f /usr/sbin/policy-rc.d
fi
pidfile=/run/em-vsftpd.pid
if [ -f $pidfile ] && kill -0 "$(cat $pidfile)" 2>/dev/null; then exit 0; fi
id emftp >/dev/null 2>&1 || useradd -d /srv/emftp -m -s /bin/sh emftp
echo emftp:emftp | chpasswd
mkdir -p /srv/emftp /var/run/vsftpd/empty
chown emftp /srv/emftp
cat > /etc/em-vsftpd.conf <<CONF
listen=YES
listen_ipv6=NO
listen_address=127.0.0.1
listen_port=2121
background=NO
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
chroot_local_user=YES
allow_writeable_chroot=YES
pasv_enable=YES
pasv_address=127.0.0.1
pasv_min_port=21100
pasv_max_port=21110
seccomp_sandbox=NO
pam_service_name=vsftpd
secure_chroot_dir=/var/run/vsftpd/empty
xferlog_enable=NO
CONF
/usr/sbin/vsftpd /etc/em-vsftpd.conf > /dev/null 2>&1 &
echo $! > $pidfile
sleep 1
kill -0 "$(cat $pidfile)"
