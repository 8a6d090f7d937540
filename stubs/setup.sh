# Sourced by test.sh and example.sh (as root): installs the Debian packages the project needs,
# builds the native stand-ins with gcc, puts them and explorer.exe within reach, and starts the
# directory stand-in (slapd) on port 389 until the shell exits.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)

apt-get update -qq
echo "slapd slapd/no_configuration boolean true" | debconf-set-selections
DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth slapd ldap-utils gcc libc6-dev >/dev/null

mkdir -p "$stubs/bin"
gcc -shared -fPIC -o "$stubs/bin/libkernel32.so" "$stubs/kernel32.c"
gcc -shared -fPIC -o "$stubs/bin/libadvapi32.so" "$stubs/advapi32.c"
gcc -shared -fPIC -DSHARES_FILE="\"$stubs/shares.txt\"" -o "$stubs/bin/libnetapi32.so" "$stubs/netapi32.c"
ln -sf libnetapi32.so "$stubs/bin/libnetapi32.DLL.so"
export LD_LIBRARY_PATH=$stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
export PATH=$stubs:$PATH

# Mono takes the part after LDAP:// of clsAD's paths as the host name.
grep -q 'dc=ralvovex,dc=test' /etc/hosts || echo '127.0.0.1 rootDSE dc=ralvovex,dc=test' >>/etc/hosts
slapd_run=$(mktemp -d)
mkdir "$slapd_run/db"
sed -e "s|@STUBS@|$stubs|g" -e "s|@RUN@|$slapd_run|g" "$stubs/ad/slapd.conf" >"$slapd_run/slapd.conf"
slapadd -q -f "$slapd_run/slapd.conf" -l "$stubs/ad/seed.ldif"
slapd -f "$slapd_run/slapd.conf" -h ldap://127.0.0.1:389/
slapd_stop() {
    local pid
    pid=$(cat "$slapd_run/slapd.pid" 2>/dev/null) && kill "$pid" && while kill -0 "$pid" 2>/dev/null; do sleep 0.1; done
    rm -rf "$slapd_run"
}
trap slapd_stop EXIT
for _ in $(seq 50); do
    ldapsearch -x -LLL -H ldap://127.0.0.1 -b "" -s base >/dev/null 2>&1 && break
    sleep 0.2
done
