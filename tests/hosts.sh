#!/usr/bin/env bash
# Real test servers for the SSH/SFTP client tests, all on 127.0.0.1 only.
#   hosts.sh setup     apt packages, users, keys, .ppk files, configs  (idempotent, needs root)
#   hosts.sh start     start every server, wait until each port listens
#   hosts.sh stop      stop every server this script started (by PID from its pid files)
#   hosts.sh status    show which ports listen
#   hosts.sh test      setup, start, build and run every test of the solution, stop
# Ports: 2222 OpenSSH sshd | 2223 ProFTPD mod_sftp (SFTP v6) | 8888 tinyproxy+BasicAuth |
#        8889 tinyproxy no auth | 1080 dante SOCKS4+5 no auth | 1081 dante SOCKS5 user/pass |
#        1082 microsocks SOCKS5 user/pass
set -euo pipefail
H=${HOSTS_DIR:-/tmp/hosts}
RUN=$H/run LOG=$H/log
TEST_USER=sshtest TEST_PASS=Passw0rd123        # SSH/SFTP login (system user)
PROXY_USER=proxyuser PROXY_PASS=proxypass       # proxy credentials (also a system user, for dante)
PPK_PASS=PpkSecret1                             # passphrase of the encrypted .ppk files
PKGS="openssh-server openssh-client openssh-sftp-server putty-tools proftpd-core proftpd-mod-crypto
      tinyproxy dante-server microsocks iproute2"

setup() {
  # never let a package's postinst start its system service (ports 22/21/8888/1080)
  local guard=0
  if [ ! -e /usr/sbin/policy-rc.d ]; then printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d; chmod 755 /usr/sbin/policy-rc.d; guard=1; fi
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $PKGS >/dev/null
  [ $guard = 1 ] && rm -f /usr/sbin/policy-rc.d

  id -u $TEST_USER  >/dev/null 2>&1 || useradd -m -s /bin/bash $TEST_USER
  id -u $PROXY_USER >/dev/null 2>&1 || useradd -M -s /usr/sbin/nologin $PROXY_USER
  echo "$TEST_USER:$TEST_PASS"   | chpasswd
  echo "$PROXY_USER:$PROXY_PASS" | chpasswd

  mkdir -p $H/sshd $H/proftpd $H/ppk $H/tinyproxy $H/dante $RUN $LOG
  mkdir -p /run/sshd && chmod 755 /run/sshd            # sshd privilege-separation dir
  local t
  for t in rsa ecdsa dsa ed25519; do                   # sshd host keys (OpenSSH format)
    [ -f $H/sshd/ssh_host_${t}_key ] || ssh-keygen -q -t $t -N '' -C host-$t -f $H/sshd/ssh_host_${t}_key; done
  for t in rsa ecdsa dsa; do                           # mod_sftp host keys (PEM format)
    [ -f $H/proftpd/host_${t}_key ] || ssh-keygen -q -m PEM -t $t -N '' -C proftpd-$t -f $H/proftpd/host_${t}_key; done
  chmod 600 $H/sshd/*_key $H/proftpd/*_key

  # PuTTY keys, old format "PuTTY-User-Key-File-2"; *_enc.ppk use aes256-cbc + $PPK_PASS
  : > $H/ppk/empty.pass; printf '%s\n' "$PPK_PASS" > $H/ppk/secret.pass
  local k bits pass
  for k in rsa dsa; do
    bits=$([ $k = rsa ] && echo 2048 || echo 1024)   # OpenSSH only accepts 1024-bit DSA
    for pass in plain enc; do
      local f=$H/ppk/${k}_v2_$pass pf=$H/ppk/$([ $pass = enc ] && echo secret || echo empty).pass
      [ -f $f.ppk ] || puttygen -q -t $k -b $bits -C ppk2-$k-$pass --ppk-param version=2 \
                         --new-passphrase $pf -o $f.ppk </dev/null 2>/dev/null
      puttygen $f.ppk -O public-openssh -o $f.pub --old-passphrase $pf </dev/null
    done
  done

  # authorized keys: OpenSSH format for sshd, RFC4716 format for mod_sftp
  local home; home=$(getent passwd $TEST_USER | cut -d: -f6)
  local pubs="$H/ppk/rsa_v2_plain.pub $H/ppk/rsa_v2_enc.pub $H/ppk/dsa_v2_plain.pub $H/ppk/dsa_v2_enc.pub"
  install -d -m 700 -o $TEST_USER -g $TEST_USER $home/.ssh $home/.sftp
  cat $pubs > $home/.ssh/authorized_keys
  for k in $pubs; do ssh-keygen -e -f $k; done > $home/.sftp/authorized_keys
  chown $TEST_USER:$TEST_USER $home/.ssh/authorized_keys $home/.sftp/authorized_keys
  chmod 600 $home/.ssh/authorized_keys $home/.sftp/authorized_keys

  write_configs
  /usr/sbin/sshd -t -f $H/sshd/sshd_config
  proftpd -t -c $H/proftpd/proftpd.conf >/dev/null 2>&1 || proftpd -t -c $H/proftpd/proftpd.conf
  echo "setup done in $H"
}

write_configs() {
cat > $H/sshd/sshd_config <<EOF
# OpenSSH 9.2 test server: 127.0.0.1:2222 only
Port 2222
ListenAddress 127.0.0.1
HostKey $H/sshd/ssh_host_rsa_key
HostKey $H/sshd/ssh_host_ecdsa_key
HostKey $H/sshd/ssh_host_dsa_key
HostKey $H/sshd/ssh_host_ed25519_key
PidFile $RUN/sshd.pid
LogLevel VERBOSE
MaxAuthTries 20
MaxSessions 50
MaxStartups 100:30:200
UsePAM yes
PasswordAuthentication yes
KbdInteractiveAuthentication yes
AuthorizedKeysFile .ssh/authorized_keys
# legacy algorithms on top of the defaults ("+" appends)
HostKeyAlgorithms +ssh-rsa,ssh-dss
PubkeyAcceptedAlgorithms +ssh-rsa,ssh-dss
KexAlgorithms +diffie-hellman-group14-sha1
Ciphers +aes256-cbc
PrintMotd no
# small, so that a large upload crosses a key exchange that the server starts
RekeyLimit 1M
Subsystem sftp internal-sftp
EOF

cat > $H/proftpd/proftpd.conf <<EOF
# ProFTPD 1.3.8 + mod_sftp test server: SFTP only (SFTP v1-6), 127.0.0.1:2223
ServerName          "proftpd-sftp-test"
ServerType          standalone
Port                2223
DefaultAddress      127.0.0.1
SocketBindTight     on
UseIPv6             off
UseReverseDNS       off
User                nobody
Group               nogroup
Umask               022
MaxInstances        50
PidFile             $RUN/proftpd.pid
ScoreboardFile      $RUN/proftpd.scoreboard
DelayEngine         off
ControlsEngine      off
WtmpLog             off
SystemLog           $LOG/proftpd.log
RequireValidShell   off
# keep AuthPAM at its default (on): "AuthPAM off" also disables mod_sftp_pam (keyboard-interactive)
AuthOrder           mod_auth_unix.c
AllowOverwrite      on

ModulePath          /usr/lib/proftpd
LoadModule          mod_sftp.c
LoadModule          mod_sftp_pam.c

<IfModule mod_sftp.c>
  SFTPEngine        on
  SFTPLog           $LOG/proftpd-sftp.log
  SFTPHostKey       $H/proftpd/host_rsa_key
  SFTPHostKey       $H/proftpd/host_ecdsa_key
  SFTPHostKey       $H/proftpd/host_dsa_key
  SFTPAuthMethods   publickey password keyboard-interactive
  # keys must be RFC4716 ("ssh-keygen -e") - OpenSSH one-line keys are NOT matched
  SFTPAuthorizedUserKeys file:~/.sftp/authorized_keys
  SFTPCompression   delayed
  # versionSelect is on by default; vendorID is off by default
  SFTPExtensions    +vendorID +versionSelect
  # default is already 1-6; stated explicitly for every client
  SFTPClientMatch   ".*" sftpProtocolVersion 1-6
</IfModule>

<IfModule mod_sftp_pam.c>
  # keyboard-interactive through PAM service /etc/pam.d/sshd
  SFTPPAMEngine      on
  SFTPPAMServiceName sshd
</IfModule>
EOF

local n
for n in auth noauth; do
  { echo "# tinyproxy 1.11 HTTP CONNECT proxy ($n): 127.0.0.1:$([ $n = auth ] && echo 8888 || echo 8889)"
    cat <<EOF
User nobody
Group nogroup
Port $([ $n = auth ] && echo 8888 || echo 8889)
Listen 127.0.0.1
Timeout 600
LogFile "$LOG/tinyproxy-$n.log"
LogLevel Info
PidFile "$RUN/tinyproxy-$n.pid"
MaxClients 100
Allow 127.0.0.1
ConnectPort 2222
ConnectPort 2223
DisableViaHeader Yes
EOF
    [ $n = auth ] && echo "BasicAuth $PROXY_USER $PROXY_PASS"
  } > $H/tinyproxy/tinyproxy-$n.conf
  touch $LOG/tinyproxy-$n.log; chown nobody:nogroup $LOG/tinyproxy-$n.log   # opened after dropping to nobody
done

for n in noauth auth; do
  local port method
  if [ $n = noauth ]; then port=1080 method=none; else port=1081 method=username; fi
  cat > $H/dante/danted-$n.conf <<EOF
# dante 1.4.2 ($n): 127.0.0.1:$port  socksmethod=$method $( [ $n = noauth ] && echo '(SOCKS4 and SOCKS5)' || echo '(SOCKS5 RFC1929, checked against system users)')
logoutput: $LOG/danted-$n.log
internal: 127.0.0.1 port = $port
external: 127.0.0.1
clientmethod: none
socksmethod: $method
user.privileged: root
user.unprivileged: nobody
client pass {
  from: 127.0.0.0/8 to: 0.0.0.0/0
  log: error connect disconnect
}
socks pass {
  from: 127.0.0.0/8 to: 127.0.0.0/8
  command: connect
  protocol: tcp
  socksmethod: $method
  log: error connect disconnect
}
socks block {
  from: 0.0.0.0/0 to: 0.0.0.0/0
  log: error connect
}
EOF
done
}

listening() { ss -Hltn "sport = :$1" 2>/dev/null | grep -q LISTEN; }

launch() {  # launch NAME PORT CMD...   (runs in foreground mode, detached with setsid)
  local name=$1 port=$2; shift 2
  if listening $port; then echo "$name: port $port already in use, not started"; return 0; fi
  setsid "$@" > $LOG/$name.stdout 2>&1 < /dev/null &
  echo $! > $RUN/$name.launch.pid
  local i; for i in $(seq 100); do
    if listening $port; then echo "$name: listening on 127.0.0.1:$port (pid $(cat $RUN/$name.launch.pid))"; return 0; fi
    kill -0 $(cat $RUN/$name.launch.pid) 2>/dev/null || break; sleep 0.1; done
  echo "$name: FAILED to start, see $LOG/$name.stdout"; cat $LOG/$name.stdout; return 1
}

start() {
  mkdir -p $RUN $LOG /run/sshd
  chown nobody:nogroup $LOG/tinyproxy-*.log 2>/dev/null || true
  launch sshd            2222 /usr/sbin/sshd -D -e -f $H/sshd/sshd_config -p 2222
  launch proftpd         2223 proftpd -n -c $H/proftpd/proftpd.conf
  launch tinyproxy-auth  8888 tinyproxy -d -c $H/tinyproxy/tinyproxy-auth.conf
  launch tinyproxy-noauth 8889 tinyproxy -d -c $H/tinyproxy/tinyproxy-noauth.conf
  launch danted-noauth   1080 danted -f $H/dante/danted-noauth.conf -p $RUN/danted-noauth.pid
  launch danted-auth     1081 danted -f $H/dante/danted-auth.conf -p $RUN/danted-auth.pid
  launch microsocks      1082 microsocks -i 127.0.0.1 -p 1082 -b 127.0.0.1 -u $PROXY_USER -P $PROXY_PASS
}

stop() {
  local f pid
  for f in $RUN/*.launch.pid; do
    [ -e "$f" ] || continue
    pid=$(cat "$f")
    if kill -0 "$pid" 2>/dev/null; then
      kill "$pid"
      local i; for i in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
      kill -0 "$pid" 2>/dev/null && kill -9 "$pid"
      echo "stopped $(basename "$f" .launch.pid) (pid $pid)"
    fi
    rm -f "$f" "$RUN/$(basename "$f" .launch.pid).pid"
  done
}

status() { local p; for p in 2222 2223 8888 8889 1080 1081 1082; do
  if listening $p; then echo "127.0.0.1:$p listening"; else echo "127.0.0.1:$p DOWN"; fi; done; }

run_tests() {  # the README's one command: hosts up, all tests, hosts down (by PID)
  setup
  start
  trap stop EXIT
  cd "$(dirname "$0")/.." && dotnet test Xceed.SSH.slnx
}

case ${1:-} in
  setup) setup ;; start) start ;; stop) stop ;; status) status ;; test) run_tests ;;
  restart) stop; start ;;
  *) echo "usage: $0 setup|start|stop|restart|status|test"; exit 2 ;;
esac
