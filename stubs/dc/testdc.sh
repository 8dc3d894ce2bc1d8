#!/bin/bash
# Stands in for an Active Directory domain controller, for the tests and the README's examples:
# Samba's AD DC (Debian packages samba, samba-ad-dc) for the test domain corp.example.test
# (NetBIOS CORP, DC dc1.corp.example.test) on 127.0.0.1, seeded with OUs, users, groups, a
# computer, a contact and explicit permission entries.
# Usage: testdc.sh start|stop    Data folder: $ADPR_DC_DIR (default /var/lib/adpr-testdc).
# start provisions and seeds once (a half-made folder is made anew), then starts the DC if it
# isn't running and waits until LDAP answers. stop stops the DC and keeps its data.
set -euo pipefail
D=${ADPR_DC_DIR:-/var/lib/adpr-testdc}
CONF=$D/etc/smb.conf SAM=$D/private/sam.ldb PIDFILE=$D/run/samba.pid
BASE=DC=corp,DC=example,DC=test SALES=OU=Sales,DC=corp,DC=example,DC=test
USER_PASS='Us3r!Pass2026'
USER_CLASS=bf967aba-0de6-11d0-a285-00aa003049e2 RESET_PASSWORD=00299570-246d-11d0-a768-00aa006e0529

running() { [ -f "$PIDFILE" ] && kill -0 "$(cat "$PIDFILE")" 2>/dev/null; }
st() { samba-tool "$@" -H "$SAM" >/dev/null; }
sid() { ldbsearch -H "$SAM" "(sAMAccountName=$1)" objectSid | sed -n 's/^objectSid: //p'; }
ace() { st dsacl set --objectdn="$1" --sddl="$2"; }

provision() {
  rm -rf "${D:?}"/{etc,private,state,cache,run,log,bind-dns,seeded,*.tdb,msg.*}
  mkdir -p "$D/run" "$D/log"
  samba-tool domain provision -s /dev/null --targetdir="$D" --realm=CORP.EXAMPLE.TEST --domain=CORP \
    --host-name=dc1 --host-ip=127.0.0.1 --dns-backend=NONE --adminpass='Adm1n!Pass2026' -q \
    --option="pid directory = $D/run" --option="log file = $D/log/samba.log" \
    --option="interfaces = 127.0.0.1" --option="bind interfaces only = yes" \
    --option="server services = ldap, cldap, kdc" >"$D/log/provision.log" 2>&1 ||
    { echo "testdc: provision failed; see $D/log/provision.log" >&2; exit 1; }
  # provision leaves out settings that equal the default values of its own -s file
  sed -i '/^\[global\]/a\	ldap server require strong auth = no' "$CONF"
}

seed() {
  st ou create OU=Sales,$BASE
  st ou create OU=Archive,$SALES
  st ou create OU=IT,$BASE
  st user create reporter 'Rep0rter!Pass2026'
  st user create alice "$USER_PASS" --userou=OU=Sales --given-name=Alice --surname=Archer
  st user create bob "$USER_PASS" --userou=OU=Sales --given-name=Bob --surname=Baker
  st user create carol "$USER_PASS" --userou=OU=Sales --given-name=Carol --surname=Carter
  st user create dan "$USER_PASS" --userou=OU=IT --given-name=Dan --surname=Dalton
  st group add "Sales Team" --groupou=OU=Sales
  st group add "Sales Managers" --groupou=OU=Sales
  st group add Helpdesk --groupou=OU=IT
  st group addmembers "Sales Team" "alice,Sales Managers,carol"
  st group addmembers "Sales Managers" bob
  st group addmembers Helpdesk dan
  st computer create SALES-PC01 --computerou=OU=Sales
  st contact create "Dave Contact" --ou=OU=Sales --given-name=Dave --surname=Contact \
    --display-name="Dave Contact"
  local team managers helpdesk temp
  team=$(sid "Sales Team") managers=$(sid "Sales Managers") helpdesk=$(sid Helpdesk)
  ldbmodify -H "$SAM" >/dev/null <<EOF
dn: CN=Carol Carter,$SALES
changetype: modify
replace: primaryGroupID
primaryGroupID: ${team##*-}
EOF
  ace "$SALES" "(OA;;CCDC;$USER_CLASS;;$managers)"
  ace "$SALES" "(OA;CIIO;RP;;$USER_CLASS;$team)"
  ace "$SALES" "(OA;CIIO;CR;$RESET_PASSWORD;$USER_CLASS;$helpdesk)"
  ace "$SALES" "(D;;SDDT;;;WD)"
  # an entry for an account that is then deleted, so it names a SID that no longer exists
  st user create temp.deleted "$USER_PASS" --userou=OU=Sales
  temp=$(sid temp.deleted)
  ace "$SALES" "(A;;RP;;;$temp)"
  st user delete temp.deleted
  # OU=Archive: inheritance blocked (protected DACL, inherited entries removed), with one
  # explicit entry of its own besides those every new OU gets
  ace "OU=Archive,$SALES" "(A;;RP;;;$managers)"
  ldbmodify -H "$SAM" >/dev/null <<EOF
dn: OU=Archive,$SALES
changetype: modify
replace: nTSecurityDescriptor
nTSecurityDescriptor: $(samba-tool dsacl get --objectdn="OU=Archive,$SALES" -H "$SAM" | tail -1 |
  sed 's/D:AI/D:PAI/; s/([A-Z]*;[A-Z]*ID[A-Z]*;[^)]*)//g')
EOF
  touch "$D/seeded"
}

case ${1:-} in
start)
  if [ ! -f "$D/seeded" ]; then
    ! running || kill "$(cat "$PIDFILE")"
    while running; do sleep 0.2; done
    provision
    seed
  fi
  grep -q ' dc1\.corp\.example\.test' /etc/hosts || echo '127.0.0.1 corp.example.test dc1.corp.example.test dc1' >>/etc/hosts
  running || samba -s "$CONF"
  for _ in $(seq 100); do
    ldbsearch -H ldap://127.0.0.1 -s base -b '' dnsHostName >/dev/null 2>&1 && exit 0
    sleep 0.3
  done
  echo "testdc: LDAP on 127.0.0.1 did not answer; see $D/log" >&2; exit 1 ;;
stop)
  if running; then kill "$(cat "$PIDFILE")"; while running; do sleep 0.2; done; fi ;;
*) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
