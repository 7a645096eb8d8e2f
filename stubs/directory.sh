#!/usr/bin/env bash
# Stand-in for the portal's Active Directory domain controller: Debian's Samba as an AD DC,
# provisioned in .run/samba with LDAPS on 636 for corp.portal.test and dc1.corp.portal.test,
# both mapped to this machine in /etc/hosts. It fills a small test directory through samba-tool.
set -e
cd "$(dirname "$0")/.."
dir=$PWD/.run/samba
pass=Portal-Admin1
tool() { samba-tool "$@" -s "$dir/etc/smb.conf" >/dev/null; }
grep -q 'dc1.corp.portal.test' /etc/hosts || echo '127.0.0.1 corp.portal.test dc1.corp.portal.test' >> /etc/hosts
if [ ! -f "$dir/etc/smb.conf" ]; then
  rm -rf "$dir"; mkdir -p "$dir/tls"
  # A CA of its own, trusted by the system and by Mono, signs a certificate for both names.
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=portal-test-ca \
    -keyout "$dir/tls/ca.key" -out "$dir/tls/ca.pem" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj /CN=dc1.corp.portal.test \
    -keyout "$dir/tls/key.pem" -out "$dir/tls/dc.csr" 2>/dev/null
  printf 'subjectAltName=DNS:dc1.corp.portal.test,DNS:corp.portal.test\n' > "$dir/tls/san"
  openssl x509 -req -in "$dir/tls/dc.csr" -CA "$dir/tls/ca.pem" -CAkey "$dir/tls/ca.key" -CAcreateserial \
    -days 3650 -extfile "$dir/tls/san" -out "$dir/tls/cert.pem" 2>/dev/null
  chmod 600 "$dir/tls/key.pem"
  samba-tool domain provision --targetdir="$dir" --realm=CORP.PORTAL.TEST --domain=CORP --host-name=dc1 \
    --server-role=dc --dns-backend=NONE --adminpass=$pass --use-rfc2307 \
    --option="interfaces=lo" --option="bind interfaces only=yes" --option="server services=ldap" \
    --option="tls keyfile=$dir/tls/key.pem" --option="tls certfile=$dir/tls/cert.pem" \
    --option="tls cafile=$dir/tls/ca.pem" > "$dir/provision.log" 2>&1
  # The test directory: nested groups, a membership cycle, a computer member, a PSO.
  tool user create alice $pass --given-name=Alice --surname=Archer --mail-address=alice@corp.portal.test
  tool user create bob $pass
  tool user create carol $pass --given-name=Carol --surname=Cole
  tool user create dave $pass --given-name=Dave
  tool user setexpiry dave --noexpiry
  tool computer create PC1
  tool group add Finance --description="Finance staff"
  tool group add "Finance Managers"
  tool group add "Payroll (UK)" --description="UK payroll"
  tool group add CycleA
  tool group add CycleB
  tool group addmembers Finance 'alice,bob,Finance Managers,PC1$'
  tool group addmembers "Finance Managers" 'carol'
  tool group addmembers "Payroll (UK)" 'dave'
  tool group addmembers CycleA 'CycleB,alice'
  tool group addmembers CycleB 'CycleA,carol'
  tool domain passwordsettings pso create PSO90 1 --max-pwd-age=90
  tool domain passwordsettings pso apply PSO90 carol
fi
# The CA is trusted anew on each start, as another checkout may have put its own in its place.
cp "$dir/tls/ca.pem" /usr/local/share/ca-certificates/portal-test-ca.crt
update-ca-certificates >/dev/null 2>&1
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
pgrep -f "samba -s $dir" >/dev/null || samba -s "$dir/etc/smb.conf" -D
for i in $(seq 60); do (echo > /dev/tcp/127.0.0.1/636) 2>/dev/null && exit 0; sleep 1; done
echo "the directory did not start" >&2; exit 1
