#!/bin/bash
# Setup: installs what the project needs on Debian, creates the test account, starts sshd on
# 127.0.0.1:22 and makes the registration an installer would make. Run as root.
set -e
VSB_HOST=${VSB_HOST:-127.0.0.1}
VSB_USER=${VSB_USER:-vsbtest}
VSB_PASSWORD=${VSB_PASSWORD:-vsbtest-Pass1}

export DEBIAN_FRONTEND=noninteractive
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v sshd >/dev/null \
    || ! command -v gdb >/dev/null || ! command -v gcc >/dev/null || ! command -v xdotool >/dev/null \
    || ! command -v import >/dev/null || [ ! -e /usr/lib/gcc/x86_64-linux-gnu/12/32/libgcc.a ]; then
    apt-get update -qq
    # gcc-multilib: the debug engine keeps addresses in 32 bits, so programs are built with -m32.
    apt-get install -y -qq mono-complete xvfb xdotool imagemagick openssh-server gdb gcc gcc-multilib >/dev/null
fi

id "$VSB_USER" >/dev/null 2>&1 || useradd -m -s /bin/bash "$VSB_USER"
echo "$VSB_USER:$VSB_PASSWORD" | chpasswd

ssh-keygen -A >/dev/null
mkdir -p /run/sshd
cat > /etc/ssh/sshd_config.d/vsbridge.conf <<CONF
ListenAddress 127.0.0.1
Port 22
PasswordAuthentication yes
KbdInteractiveAuthentication yes
MaxStartups 100
MaxSessions 100
CONF
pkill -x sshd || true
sleep 1
/usr/sbin/sshd

# The registration an installer makes: the data folder, and Cygwin's root (here the local root).
mkdir -p /var/lib/vsbridge
csharp -e 'var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Renlatix");
k.SetValue("DataDir", "/var/lib/vsbridge/");
Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Cygwin\setup").SetValue("rootdir", "/");'

echo "export VSB_HOST=$VSB_HOST VSB_USER=$VSB_USER VSB_PASSWORD=$VSB_PASSWORD"
